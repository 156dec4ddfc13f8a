Imports HomeSeerAPI
Imports Types = HSPI_FitbitSeer.FitbitSetup.DeviceTypes

Public Class AccountTests
    Public Sub New()
        EnsureStarted()
    End Sub

    ''' <summary>The root's child of this type, 0 when there is none; throws when there are two.</summary>
    Private Shared Function Child(root As Integer, type As Types) As Integer
        ' Children are matched by their subtype description against the enum member's name. A type
        ' is found only once a child carrying that exact name exists.
        Return utils.hs.GetDeviceByRef(root).AssociatedDevices(utils.hs).SingleOrDefault(
            Function(ref) utils.hs.GetDeviceByRef(ref).DeviceType_Get(utils.hs).Device_SubType_Description = type.ToString())
    End Function

    ''' <summary>
    ''' Value and string are joined with " | ", so a device with an empty string shows as "9000 | ".
    ''' Child is looked up once for each half.
    ''' </summary>
    Private Shared Function Shows(root As Integer, type As Types) As String
        Return utils.hs.DeviceValue(Child(root, type)) & " | " & utils.hs.DeviceString(Child(root, type))
    End Function

    <Fact>
    Public Sub CodeFromTheSignInAuthenticatesTheAccountAndItsPageShowsTheName()
        Dim ref = AddAccount()
        Authorize(ref, "ANN1")
        Assert.Equal("ANN1", FitbitSetup.GetRootData(ref).UserId)
        ' "Ann" is the display name that the ANN1 account's profile carries.
        Assert.Contains("Authenticated as Ann", Hspi.ConfigDevice(ref, "", 0, False))
    End Sub

    <Fact>
    Public Sub AnEmptyOrWrongCodeLeavesTheAccountUnauthenticatedAndIsLogged()
        Dim ref = AddAccount()
        ' Both codes go to the same fresh account. Each one must leave it unauthenticated and add
        ' its own log line.
        For Each code In {"", "not-a-code"}
            Hspi.ConfigDevicePost(ref, "id=VerifyCode&AuthorizationCode=" & code, "", 0)
            Assert.False(FitbitSetup.GetRootData(ref).IsAuthenticated())
            Assert.Contains("The authorization code '" & code & "' was not accepted", LogText())
        Next
        ' The token endpoint's OAuth error code is passed through into the log.
        Assert.Contains("invalid_grant", LogText())
    End Sub

    <Fact>
    Public Sub CheckedDataTypesAreStoredOnTheAccountAndShownAgain()
        Dim ref = AddAccount()
        ' Only the literal "checked" turns a data type on; "unchecked" stores False.
        Hspi.ConfigDevicePost(ref, "id=SaveData&AuthorizationCode=&chkUse_Sleep_Start=unchecked&chkUse_Activity_Steps=checked", "", 0)
        Dim setup = FitbitSetup.GetRootData(ref)
        Assert.False(setup.Use_Sleep_Start)
        Assert.True(setup.Use_Activity_Steps)
        Dim page = Hspi.ConfigDevice(ref, "", 0, False)
        ' The closing bracket right after the name proves that the unchecked box is rendered
        ' without the checked attribute.
        Assert.Contains("name='chkUse_Sleep_Start'>", page)
        Assert.Contains("name='chkUse_Activity_Steps' checked>", page)
    End Sub

    <Fact>
    Public Sub EachTickFillsOneSetOfChildDevicesPerAuthorizedAccount()
        Dim ann = AddAccount()
        Authorize(ann, "ANN1")
        Dim ned = AddAccount()
        Authorize(ned, "NED1")
        ' Ned turns steps off. That is why his set below has 14 children against Ann's 15, and why
        ' Child finds no steps device for him.
        Hspi.ConfigDevicePost(ned, "id=SaveData&chkUse_Activity_Steps=unchecked", "", 0)
        Dim pat = AddAccount()
        Authorize(pat, "PAT1")
        ' The stranger never authorizes, so the tick must skip this account and log a message
        ' instead of creating children.
        Dim stranger = AddAccount()
        ' A one-second interval makes the running timer tick almost at once.
        Post("id=timer&oTimespanTimer=00:00:01")
        WaitFor(Function() Child(ann, Types.HeartRate_Resting) <> 0 AndAlso Child(ned, Types.HeartRate_Resting) <> 0 AndAlso Child(pat, Types.HeartRate_Resting) <> 0)
        ' The wait covers only one child per account. The pause leaves time for the rest of each
        ' set before exact counts and values are asserted.
        Threading.Thread.Sleep(2500)

        Assert.Equal(15, utils.hs.GetDeviceByRef(ann).AssociatedDevices(utils.hs).Length)
        Assert.Equal("9000 | ", Shows(ann, Types.Activity_Steps))
        Assert.Equal("8.4 | 8.4 km", Shows(ann, Types.Activity_Distance))
        Assert.Equal("2100 | ", Shows(ann, Types.Activity_Calories_Burned))
        ' The 35 active minutes are fairly active 20 plus very active 15; sedentary 600 comes
        ' straight from the summary.
        Assert.StartsWith("35 | <div>Active minutes: 35<br/>Sedentary: 600", Shows(ann, Types.Activity_Active_Minutes))
        Assert.Equal("12 | ", Shows(ann, Types.Activity_Stairs))
        Assert.Equal("60 | 60.0 kg", Shows(ann, Types.Profile_Weight))
        Assert.Equal("480 | 8h 0m", Shows(ann, Types.Sleep_Time_in_bed))
        Assert.Equal("420 | 7h 0m", Shows(ann, Types.Sleep_Time_asleep))
        Assert.StartsWith("91 | <div>Efficiency: 91%", Shows(ann, Types.Sleep_Quality))
        ' Sleep start and end are minutes after midnight. The 23:10 start gives 23*60+10 = 1390,
        ' and 480 minutes in bed later is 07:10, which gives 7*60+10 = 430.
        Assert.Equal(1390, utils.hs.DeviceValue(Child(ann, Types.Sleep_Start)))
        Assert.Equal(430, utils.hs.DeviceValue(Child(ann, Types.Sleep_End)))
        ' 90 is the second heart-rate zone's minutes, shown as 1h 30m.
        Assert.Equal("90 | 1h 30m", Shows(ann, Types.HeartRate_Fat_Burn_Time))
        Assert.Equal("60 | 60 BPM", Shows(ann, Types.HeartRate_Resting))

        Assert.Equal(14, utils.hs.GetDeviceByRef(ned).AssociatedDevices(utils.hs).Length)
        Assert.Equal(0, Child(ned, Types.Activity_Steps))
        ' Ned's profile units are en_US, so his 10 km are converted: 10 * 0.62137 ≈ 6.2137 miles.
        ' Likewise 80 kg below becomes 176.4 lbs.
        Assert.Equal(6.2137, utils.hs.DeviceValue(Child(ned, Types.Activity_Distance)), 4)
        Assert.Equal("6.2 miles", utils.hs.DeviceString(Child(ned, Types.Activity_Distance)))
        Assert.Equal("176.4 | 176.4 lbs", Shows(ned, Types.Profile_Weight))
        ' A child links back to its own root and to nothing else.
        Assert.Equal(ned, utils.hs.GetDeviceByRef(Child(ned, Types.Activity_Stairs)).AssociatedDevices(utils.hs).Single())

        ' Pat grants no profile, so the units are unknown: distance and weight are skipped.
        Assert.Equal(0, Child(pat, Types.Activity_Distance))
        Assert.Equal(0, Child(pat, Types.Profile_Weight))
        Assert.Equal(5000, utils.hs.DeviceValue(Child(pat, Types.Activity_Steps)))

        Assert.Empty(utils.hs.GetDeviceByRef(stranger).AssociatedDevices(utils.hs))
        Assert.Contains("Could not update Fitbit data because the account isn't authenticated.", LogText())
    End Sub

    <Fact>
    Public Sub AddDeviceMakesARootThatWorksAsAnAccount()
        ' The page is opened with newDevice True, as for a device just made through HomeSeer's
        ' add-device. The assertions that follow show this turns the plain device into an account
        ' root.
        Dim ref = utils.hs.NewDeviceRef("New device")
        Assert.Contains("Not authenticated", Hspi.ConfigDevice(ref, "", 0, True))
        Assert.Equal(Enums.eRelationship.Parent_Root, utils.hs.GetDeviceByRef(ref).Relationship(utils.hs))
        Authorize(ref, "NED1")
        Post("id=timer&oTimespanTimer=00:00:01")
        ' The test waits for the value 4000, Ned's steps, and not only for the device to exist, so
        ' it does not read a child that has been made but not yet filled.
        WaitFor(Function() Child(ref, Types.Activity_Steps) <> 0 AndAlso utils.hs.DeviceValue(Child(ref, Types.Activity_Steps)) = 4000)
    End Sub

    <Fact>
    Public Sub AFailedRefreshIsLoggedAndTheStoredTokenStillFetchesTheData()
        Dim ref = AddAccount()
        Authorize(ref, "ANN1")
        ' The refresh token is spoiled so the refresh fails, while the access token from sign-in
        ' stays valid.
        FitbitSetup.GetRootData(ref).AccessToken.RefreshToken = "spent"
        Post("id=timer&oTimespanTimer=00:00:01")
        WaitFor(Function() Child(ref, Types.Activity_Steps) <> 0)
        Assert.Contains("Refresh FAILED", LogText())
        Assert.Equal(9000, utils.hs.DeviceValue(Child(ref, Types.Activity_Steps)))
    End Sub
End Class

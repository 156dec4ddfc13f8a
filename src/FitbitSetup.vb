' Holds one Fitbit account's settings for a HomeSeer plug-in and keeps the whole instance, token
' included, in the plug-in extra data of a root device, while each child device carries only a
' data type tag. Linking an account starts with GetAuthenticateURL, then AuthenticationVerify with
' the code the user brings back; that only fills fields in memory, so SaveToRootRef has to run to
' keep them, and GetRootData reads them back later. UpdateData refreshes the token and saves it to
' the root, fetches today's profile, activity, floors, heart rate and sleep data, and writes each
' enabled value to a child device found or created by GetChildDeviceReference. The Use_ flags gate
' the device types, and CreatePropertyHTML and UpdateProperty expose them as check boxes through
' reflection.
Imports System.Reflection
Imports Fitbit.Api.Portable
Imports Fitbit.Api.Portable.OAuth2
Imports Fitbit.Models
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

<Serializable>
Public Class FitbitSetup

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Starts as a new Token so AccessToken.Set can be called at once; UpdateData turns it back
    ''' into a client token with ToOAuth2AccessToken.
    ''' </summary>
    Public Property AccessToken As New Token
    Public Property UserId As String
    Public Property Name As String

    Public Property Data_Weight As Boolean
    Public Property Data_Steps As Boolean
    Public Property Sleep As Object

    Public Overrides Function ToString() As String
        Return "UserID: " & UserId
    End Function

    ''' <summary>
    ''' Only a non-empty UserId counts, and the token itself is not looked at. VB string equality
    ''' treats Nothing as empty, so a new instance whose UserId was never set returns False.
    ''' </summary>
    Public Function IsAuthenticated() As Boolean
        If Not UserId = String.Empty Then Return True Else Return False
    End Function

    Public Function GetAuthenticateURL() As String

        Dim fb As New OAuth2Helper(Main.plugin.AppCredentials, "http://localhost")
        Dim scopes = {"activity", "heartrate", "location", "nutrition", "profile", "settings", "sleep", "social", "weight"}

        Dim redirect As String = fb.GenerateAuthUrl(scopes, Nothing)
        'add &prompt=login at the end to enable user switching
        Return redirect
    End Function

    ''' <summary>
    ''' Reads the instance stored under the key "FitbitSetup" in the device's extra data. If the
    ''' lookup gives Nothing or anything throws, Nothing is returned (errors are logged first), so
    ''' callers must check for Nothing before use.
    ''' </summary>
    Public Shared Function GetRootData(deviceref As Integer) As FitbitSetup
        Try
            Dim root As FitbitSetup = utils.PEDGet(DirectCast(utils.hs.GetDeviceByRef(deviceref), DeviceClass).PlugExtraData_Get(utils.hs), "FitbitSetup")

            If root Is Nothing Then Return Nothing

            Console.WriteLine($"FitbitSetup, SetRootData. FitbitSetup = {root.ToString()}")

            Return root
        Catch ex As Exception
            Console.WriteLine("FitbitSetup, GetRootData ERROR: " & ex.Message)
            utils.Log("FitbitSetup, GetData:  " & ex.Message, utils.LogType.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Puts this instance under "FitbitSetup" into the device's extra data: it fetches the extra
    ''' data, adds to it, sets it back, and then persists. Returns False after logging if any of
    ''' those steps throws.
    ''' </summary>
    Public Function SaveToRootRef(deviceref As Integer) As Boolean
        Try

            Dim dev As DeviceClass = utils.hs.GetDeviceByRef(deviceref)
            Dim data = dev.PlugExtraData_Get(utils.hs)
            utils.PEDAdd(data, "FitbitSetup", Me)
            dev.PlugExtraData_Set(utils.hs) = data

            ' SaveEventsDevices writes HomeSeer's device store so the settings survive a restart.
            utils.hs.SaveEventsDevices()

            Console.WriteLine($"FitbitSetup, SetRootData. FitbitSetup = {ToString()}")

            Return True
        Catch ex As Exception
            Console.WriteLine("FitbitSetup, SetRootData ERROR: " & ex.Message)

            utils.Log("FitbitSetup, SetData: " & ex.Message, utils.LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the data type tag that SetChildData put on a child device under "FitbitDeviceType". In
    ''' VB, Nothing for an enum is its zero member, so a missing tag or a failure comes back as
    ''' Activity_Steps, the same as a real Activity_Steps tag.
    ''' </summary>
    Public Shared Function GetChildData(deviceref As Integer) As DeviceTypes
        Try
            Dim type As DeviceTypes = utils.PEDGet(DirectCast(utils.hs.GetDeviceByRef(deviceref), DeviceClass).PlugExtraData_Get(utils.hs), "FitbitDeviceType")


            If type = Nothing Then Return Nothing

            Return type
        Catch ex As Exception
            utils.Log("FitbitSetup, GetData: " & ex.Message, utils.LogType.Error)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tags a child device with its data type in the same fetch, add, set and SaveEventsDevices
    ''' order as SaveToRootRef. Returns False after logging if any step throws.
    ''' </summary>
    Public Shared Function SetChildData(deviceref As Integer, type As DeviceTypes) As Boolean
        Try
            Dim dev As DeviceClass = utils.hs.GetDeviceByRef(deviceref)
            Dim data = dev.PlugExtraData_Get(utils.hs)
            utils.PEDAdd(data, "FitbitDeviceType", type)
            dev.PlugExtraData_Set(utils.hs) = data
            utils.hs.SaveEventsDevices()

            Return True
        Catch ex As Exception
            utils.Log("FitbitSetup, SetChildData: " & ex.Message, utils.LogType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the root's associated devices for the first one whose subtype description equals the
    ''' enum member's name, e.g. "Sleep_Quality", and returns its ref. With no match it asks the
    ''' plug-in to create a child for this type, passing the account Name, so a device appears the
    ''' first time UpdateData has a value for an enabled type. Renaming an enum member stops
    ''' existing children from matching, and new ones are created instead.
    ''' </summary>
    Private Function GetChildDeviceReference(rootref As Integer, type As DeviceTypes) As Integer

        Dim childrefs() As Integer = DirectCast(utils.hs.GetDeviceByRef(rootref), DeviceClass).AssociatedDevices(utils.hs)
        Dim found As Boolean = False

        For i = 0 To childrefs.Count - 1

            Dim child As DeviceClass = utils.hs.GetDeviceByRef(childrefs(i))

            ' Refs that no longer resolve to a device are skipped rather than matched.
            If child Is Nothing OrElse Not child.DeviceType_Get(utils.hs).Device_SubType_Description = type.ToString() Then
                found = False
                Continue For
            End If

            found = True
            Return childrefs(i)
        Next

        If Not found Then
            Return Main.plugin.CreateChildDevice(rootref, type, Name)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Update_Yesterday also starts with "U", so CreatePropertyHTML lists it next to the Use_
    ''' flags.
    ''' </summary>
    Public Property Update_Yesterday As Boolean = False

    ''' <summary>
    ''' Each Use_ flag is True by default and enables one or more cases in UpdateData; Use_HeartRate
    ''' alone covers every heart rate device updated there. CreatePropertyHTML finds these flags
    ''' through their leading "U", so a new flag needs no extra UI code.
    ''' </summary>
    Public Property Use_Activity_Steps As Boolean = True
    Public Property Use_Activity_Active_Minutes As Boolean = True
    Public Property Use_Activity_Distance As Boolean = True
    Public Property Use_Activity_Calories_Burned As Boolean = True
    Public Property Use_Activity_Stairs As Boolean = True

    Public Property Use_Profile_Weight As Boolean = True
    Public Property Use_Profile_BodyFat As Boolean = True

    Public Property Use_Sleep_Time_in_bed As Boolean = True
    Public Property Use_Sleep_Time_asleep As Boolean = True
    Public Property Use_Sleep_Quality As Boolean = True
    Public Property Use_Sleep_Start As Boolean = True
    Public Property Use_Sleep_End As Boolean = True
    Public Property Use_Device_LastUpdate As Boolean = True
    Public Property Use_Device_Battery As Boolean = True

    Public Property Use_HeartRate As Boolean = True


    ''' <summary>
    ''' Builds one table row with a check box for each readable public property whose name starts
    ''' with "U", except UserId. The id is "chk" plus the property name, and the label drops "Use_"
    ''' and turns underscores into spaces. For example, Use_Activity_Steps gets the id
    ''' chkUse_Activity_Steps and the label "Activity Steps".
    ''' </summary>
    Public Function CreatePropertyHTML() As String
        Dim builder As New System.Text.StringBuilder

        For Each p As PropertyInfo In Me.GetType.GetProperties()

            If Not p.Name.StartsWith("U") Then Continue For
            If p.Name = "UserId" Then Continue For
            If Not p.CanRead Then Continue For

            Dim cb As New Scheduler.clsJQuery.jqCheckBox("chk" & p.Name, p.Name.Replace("Use_", "").Replace("_", " "), "DeviceUtility", False, True)
            ' GetValue returns Object, so this assignment relies on every listed property being
            ' Boolean.
            cb.checked = p.GetValue(Me, Nothing)
            builder.Append("<tr>")

            builder.Append("<td class='tablerowodd'>" & cb.Build & "</td>")

            builder.Append("</tr>")


        Next
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Sets a property, found by its exact case-sensitive name, to a Boolean. An unknown or
    ''' read-only name is ignored without a message; a matching property of another type makes
    ''' SetValue throw.
    ''' </summary>
    Public Sub UpdateProperty(propertyname As String, value As Boolean)
        Dim p As PropertyInfo = (From properties As PropertyInfo In Me.GetType().GetProperties()
                       Where properties.Name = propertyname).FirstOrDefault()

        If Not p Is Nothing AndAlso p.CanWrite Then
            p.SetValue(Me, value, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Exchanges the code from the page built by GetAuthenticateURL for a token, refreshes it at
    ''' once, and keeps only the refreshed token and its user id. The display name is optional: if
    ''' the profile can't be read, the method still returns True and leaves Name unchanged. A
    ''' failure in the exchange or refresh returns False before AccessToken or UserId change.
    ''' Nothing is saved here.
    ''' </summary>
    Public Async Function AuthenticationVerify(pin As String) As Task(Of Boolean)

        Try
            Dim handler As New OAuth2Helper(Main.plugin.AppCredentials, "http://localhost")
            Dim tok As OAuth2AccessToken = Await handler.ExchangeAuthCodeForAccessTokenAsync(pin)

            Console.WriteLine("Token received")
            Console.WriteLine("Type: " & tok.TokenType)
            Console.WriteLine("Expires in: " & tok.ExpiresIn)

            Dim client As New FitbitClient(Main.plugin.AppCredentials, tok, True)
            ' From here on only atok is stored; tok is used just to build the client.
            Dim atok As OAuth2AccessToken = Await client.RefreshOAuth2TokenAsync()

            AccessToken.Set(atok)
            UserId = AccessToken.UserId

            Try
                Dim profile As UserProfile = Await client.GetUserProfileAsync()
                Name = profile.DisplayName
            Catch
                Console.WriteLine("Could Not get username")
            End Try

            Return True

        Catch ex As Exception

            Console.WriteLine("AuthenticationVerify ERROR: " & ex.Message)

            Return False
        End Try

    End Function


    ''' <summary>
    ''' Member names double as the device subtype descriptions matched in GetChildDeviceReference
    ''' and as the values stored by SetChildData. UpdateData walks them in declaration order, which
    ''' is also the order in which missing children get created.
    ''' </summary>
    Public Enum DeviceTypes
        Activity_Steps
        Activity_Active_Minutes
        Activity_Distance
        Activity_Calories_Burned
        Activity_Stairs

        Profile_Weight
        Profile_BodyFat

        Sleep_Time_in_bed
        Sleep_Time_asleep
        Sleep_Quality
        Sleep_Start
        Sleep_End

        Device_LastUpdate
        Device_Battery

        HeartRate_Out_Of_Bounds_Time
        HeartRate_Fat_Burn_Time
        HeartRate_Cardio_Time
        HeartRate_Peak_Time
        HeartRate_Resting
    End Enum

    ''' <summary>
    ''' Pulls today's data for this account and pushes it onto the root's child devices. Each source
    ''' is fetched in its own Try and sets a got_ flag or a Nullable only on success, so one failing
    ''' call skips only the devices that depend on it. As an Async Sub it can't be awaited, so
    ''' callers don't learn when it finishes.
    ''' </summary>
    Public Async Sub UpdateData(root As Integer)
        Dim day As Date = Now
        ' Only the date part is used, so every request is for the current local day.
        Dim StartDate As Date = day.Date

        ' Without a UserId nothing is fetched and a warning is logged.
        If Not Me.IsAuthenticated() Then
            Console.WriteLine("Authenticate first!")
            utils.Log("Could not update Fitbit data because the account isn't authenticated.", utils.LogType.Warning)
            Return
        End If

        Dim got_weight As Boolean = False
        Dim got_data As Boolean = False
        Dim got_sleep As Boolean = False
        Dim got_heart_rate As Boolean = False

        Console.WriteLine("Checking " & Name & " at " & Now())

        ' The root's last-change time marks when the check ran, even if no value changes
        ' afterwards.
        utils.hs.SetDeviceLastChange(root, Now)

        Dim client As New FitbitClient(Main.plugin.AppCredentials, AccessToken.ToOAuth2AccessToken, True)

        'Refresh first, else the other methods will throw an error. (4.0 error)
        Try
            ' On success the new token is saved to the root at once, so the next run starts from
            ' it. A failed refresh is only written to the console, and the calls below then use
            ' the stored token.
            Console.WriteLine("Trying to refresh token...")
            Dim atok As OAuth2AccessToken = Await client.RefreshOAuth2TokenAsync()
            AccessToken.Set(atok)
            SaveToRootRef(root)
            Console.WriteLine("Got new refresh token")
        Catch ex As Exception
            Console.WriteLine("Refresh FAILED! Error: " & ex.Message)
        End Try

        Dim profile As UserProfile = Nothing

        Try
            ' If this call fails, profile stays Nothing and got_weight stays False; the distance
            ' case checks profile itself.
            profile = Await client.GetUserProfileAsync()

            'HS4.0 check if we have weight or height entered. (4.0.1* error)
            If profile.Weight > 0 Then got_weight = True
        Catch ex As Exception
            Console.WriteLine("Error fetching profile data, message: " & ex.Message)
        End Try


        Dim profileWeight As Double

        ' profileWeight is assigned only when a weight exists, and the weight case also requires
        ' got_weight.
        If got_weight Then profileWeight = profile.Weight

        Dim result As ActivitySummary = Nothing

        Dim StepsCount As Integer = 0

        Dim SedentaryMinutesCount As Integer = 0
        Dim LightlyActiveMinutesCount As Integer = 0
        Dim FairlyActiveMinutesCount As Integer = 0
        Dim VeryActiveMinutesCount As Integer = 0
        Dim ActiveMinutesCount As Integer = 0

        Dim TotalDistance As Double = 0
        Dim TotalCaloriesBurned As Integer = 0

        Try
            ' got_data is set only after the summary arrives, and every use of result below is
            ' gated on it.
            result = Await client.GetDayActivitySummaryAsync(StartDate)
            got_data = True
        Catch ex As Exception
            Console.WriteLine("Error fetching activity summary")
        End Try

        If got_data Then


            StepsCount = result.Steps

            SedentaryMinutesCount = result.SedentaryMinutes
            LightlyActiveMinutesCount = result.LightlyActiveMinutes
            FairlyActiveMinutesCount = result.FairlyActiveMinutes
            VeryActiveMinutesCount = result.VeryActiveMinutes

            ' Active minutes are fairly plus very active, e.g. 20 + 15 = 35; lightly active
            ' minutes are not included.
            ActiveMinutesCount = FairlyActiveMinutesCount + VeryActiveMinutesCount

            ' Only distance entries labelled "total" are summed, then rounded to two places, e.g.
            ' 5.678 becomes 5.68.
            TotalDistance = Math.Round(result.Distances.Where(Function(d) d.Activity = "total").Select(Function(d) d.Distance).Sum(), 2)

            TotalCaloriesBurned = result.CaloriesOut
        End If

        Dim StairsCount As Nullable(Of Double)

        Try
            ' Floors come from a one-day time series with the same start and end date, and the
            ' entry values are summed as numbers. If the call or a conversion fails, StairsCount
            ' stays Nothing and the stairs device is skipped.
            Dim data As TimeSeriesDataList = Await client.GetTimeSeriesAsync(TimeSeriesResourceType.Floors, StartDate, StartDate)
            StairsCount = data.DataList.Sum(Function(stair) CDbl(stair.Value))
        Catch
            utils.Log($"Could not get stairs count", utils.LogType.Debug)
        End Try

        Dim OutOfBoundsHeartRate As TimeSpan
        Dim FatBurnHeartRate As TimeSpan
        Dim CardioHeartRate As TimeSpan
        Dim PeakHeartRate As TimeSpan
        Dim RestingHeartRate As Integer

        Try
            If got_data Then
                ' Zones are taken by position: 0 is out of bounds, 1 fat burn, 2 cardio and 3
                ' peak.
                OutOfBoundsHeartRate = TimeSpan.FromMinutes(result.HeartRateZones(0).Minutes)
                FatBurnHeartRate = TimeSpan.FromMinutes(result.HeartRateZones(1).Minutes)
                CardioHeartRate = TimeSpan.FromMinutes(result.HeartRateZones(2).Minutes)
                PeakHeartRate = TimeSpan.FromMinutes(result.HeartRateZones(3).Minutes)

                ' If RestingHeartRate holds no value, reading Value throws, the catch below logs
                ' it, and got_heart_rate stays False, so no heart rate device is updated on that
                ' run.
                RestingHeartRate = result.RestingHeartRate.Value
                got_heart_rate = result.RestingHeartRate.HasValue

                'Sometimes it returns data, but it's all empty. So check if the numbers are valid...
                If result.HeartRateZones.Sum(Function(hr_zone) hr_zone.Minutes) = 0 Then got_heart_rate = False
            End If
        Catch ex As Exception
            utils.Log("Could not get heart rate", utils.LogType.Debug)
        End Try

        Dim bed_time As New TimeSpan
        Dim asleep As New TimeSpan
        Dim time_to_fall_asleep As New TimeSpan
        Dim sleep_efficiency As Double = 0
        Dim awake_time As New TimeSpan
        Dim awake_times As Integer = 0
        Dim restless_time As New TimeSpan
        Dim restless_times As Integer = 0
        Dim sleep_start_time As DateTime = DateTime.MinValue
        Dim wake_time As DateTime = DateTime.MinValue
        Dim SleepData As SleepData = Nothing

        Try
            SleepData = Await client.GetSleepAsync(StartDate)
            ' An empty sleep list counts as no sleep.
            If SleepData.Sleep.Count > 0 Then
                got_sleep = True
            End If
        Catch ex As Exception
            Console.WriteLine("Error fetching sleep data")
        End Try

        If got_sleep Then
            ' Only the first sleep record is used.
            bed_time = TimeSpan.FromMinutes(SleepData.Sleep.First.TimeInBed)
            asleep = TimeSpan.FromMinutes(SleepData.Sleep.First.MinutesAsleep)
            time_to_fall_asleep = TimeSpan.FromMinutes(SleepData.Sleep.First.MinutesToFallAsleep)

            ' Efficiency is minutes asleep divided by time in bed minus time to fall asleep, as a
            ' whole percent. For example, 420 asleep, 480 in bed and 20 to fall asleep give 100 *
            ' 420 / 460 = 91.3, stored as 91.
            sleep_efficiency = Math.Round(100 * asleep.TotalMinutes / (bed_time.TotalMinutes - time_to_fall_asleep.TotalMinutes), 0)

            awake_time = TimeSpan.FromMinutes(SleepData.Sleep.First.AwakeDuration)
            awake_times = SleepData.Sleep.First.AwakeCount

            restless_time = TimeSpan.FromMinutes(SleepData.Sleep.First.RestlessDuration)
            restless_times = SleepData.Sleep.First.RestlessCount

            sleep_start_time = SleepData.Sleep.First.StartTime

            ' Wake time is the start plus time in bed, e.g. 23:30 plus 480 minutes is 07:30 the
            ' next day.
            wake_time = SleepData.Sleep.First.StartTime.AddMinutes(SleepData.Sleep.First.TimeInBed)
        End If

        'Update all the devices if they use that data type.
        For Each e In [Enum].GetValues(GetType(DeviceTypes))
            ' Each case compares the new value with the device's current value and writes only
            ' when they differ, so unchanged data leaves the device value alone.
            Select Case e
                Case DeviceTypes.Activity_Steps
                    If Use_Activity_Steps AndAlso got_data Then

                        ' Looking up the child here creates it on first use, and only when the
                        ' flag is on and data exists.
                        Dim StepsDevice As Integer = GetChildDeviceReference(root, e)
                        Dim current_steps As Double = utils.hs.DeviceValue(StepsDevice)
                        Dim new_steps As Double = 0
                        new_steps = StepsCount

                        If new_steps <> current_steps Then
                            utils.hs.SetDeviceValueByRef(StepsDevice, new_steps, True)
                        End If
                    End If
                Case DeviceTypes.Activity_Stairs
                    ' HasValue tells a fetched zero apart from a failed fetch.
                    If Use_Activity_Stairs AndAlso StairsCount.HasValue Then
                        Dim StairsDevice As Integer = GetChildDeviceReference(root, e)
                        Dim current As Double = utils.hs.DeviceValue(StairsDevice)
                        Dim new_value As Double = 0
                        new_value = StairsCount.Value

                        If new_value <> current Then
                            utils.hs.SetDeviceValueByRef(StairsDevice, new_value, True)
                        End If
                    End If
                Case DeviceTypes.Activity_Distance
                    If Use_Activity_Distance AndAlso got_data AndAlso profile IsNot Nothing Then
                        Dim device_ref As Integer = GetChildDeviceReference(root, e)
                        Dim current_distance As Double = utils.hs.DeviceValue(device_ref)
                        Dim new_distance As Double = 0

                        new_distance = TotalDistance
                        ' Any unit other than "METRIC" turns kilometres into miles. For example,
                        ' 10 km becomes 6.2137, shown as "6.2 miles", while the device value keeps
                        ' full precision.
                        If Not profile.DistanceUnit = "METRIC" Then new_distance = new_distance * 0.62137

                        If new_distance <> current_distance Then

                            utils.hs.SetDeviceString(device_ref, new_distance.ToString("f1") & " " & IIf(profile.DistanceUnit = "METRIC", "km", "miles"), False)

                            utils.hs.SetDeviceValueByRef(device_ref, new_distance, True)
                        End If
                    End If

                Case DeviceTypes.Activity_Calories_Burned
                    If Use_Activity_Calories_Burned AndAlso got_data Then
                        Dim cal_ref As Integer = GetChildDeviceReference(root, e)
                        Dim cal As Double = utils.hs.DeviceValue(cal_ref)
                        Dim cal_new As Double = 0
                        cal_new = TotalCaloriesBurned
                        If cal_new <> cal Then
                            utils.hs.SetDeviceValueByRef(cal_ref, cal_new, True)
                        End If
                    End If

                Case DeviceTypes.Activity_Active_Minutes
                    ' Days where sedentary and active minutes are both zero are skipped. The
                    ' breakdown string is rewritten on every run, but the value only on change.
                    If Use_Activity_Active_Minutes AndAlso got_data And SedentaryMinutesCount + ActiveMinutesCount > 0 Then
                        Dim active_ref As Integer = GetChildDeviceReference(root, e)
                        Dim active_current As Double = utils.hs.DeviceValue(active_ref)
                        Dim active_new As Double = 0

                        active_new = ActiveMinutesCount

                        Dim details As String = "<div>"
                        details += "Active minutes: " & ActiveMinutesCount & "<br/>"
                        details += "Sedentary: " & SedentaryMinutesCount & "<br/>"
                        details += "Lightly active: " & LightlyActiveMinutesCount & "<br/>"
                        details += "Fairly active: " & FairlyActiveMinutesCount & "<br/>"
                        details += "Very active: " & VeryActiveMinutesCount
                        details &= "</div>"

                        utils.hs.SetDeviceString(active_ref, details, False)

                        If active_new <> active_current Then
                            utils.hs.SetDeviceValueByRef(active_ref, active_new, True)
                        End If
                    End If
                Case DeviceTypes.Profile_Weight
                    If Use_Profile_Weight AndAlso got_weight Then
                        Dim weight_ref As Integer = GetChildDeviceReference(root, e)
                        Dim weight As Double = utils.hs.DeviceValue(weight_ref)
                        Dim weight_new As Double = 0
                        weight_new = profileWeight
                        ' Non-metric weights are converted from kilograms to pounds and compared
                        ' after rounding to one decimal. For example, 70 kg becomes 154.32 lbs and
                        ' is stored as 154.3, so tiny floating-point differences don't cause a
                        ' write.
                        If Not profile.WeightUnit = "METRIC" Then weight_new = weight_new * 2.20462262185
                        If Math.Round(weight_new, 1) <> weight Then

                            utils.hs.SetDeviceString(weight_ref, weight_new.ToString("f1") & " " & IIf(profile.WeightUnit = "METRIC", "kg", "lbs"), False)

                            utils.hs.SetDeviceValueByRef(weight_ref, Math.Round(weight_new, 1), True)
                        End If
                    End If
                Case DeviceTypes.Sleep_End
                    If Use_Sleep_End AndAlso got_sleep Then
                        Dim wake_ref As Integer = GetChildDeviceReference(root, e)
                        Dim wake_current As Double = utils.hs.DeviceValue(wake_ref)
                        Dim wake_new As Double = 0
                        ' The value is minutes since midnight, e.g. 07:30 gives 450, so it ignores
                        ' the date; the string shows the local long time.
                        wake_new = wake_time.Minute + (wake_time.Hour * 60)
                        If wake_new <> wake_current Then

                            utils.hs.SetDeviceString(wake_ref, wake_time.ToLongTimeString, False)

                            utils.hs.SetDeviceValueByRef(wake_ref, wake_new, True)
                        End If
                    End If
                Case DeviceTypes.Sleep_Quality
                    If Use_Sleep_Quality AndAlso got_sleep Then
                        Dim sleep_ref As Integer = GetChildDeviceReference(root, e)
                        Dim sleep_current As Double = utils.hs.DeviceValue(sleep_ref)
                        Dim sleep_new As Double = 0
                        sleep_new = sleep_efficiency

                        Dim details As String = "<div>"
                        details += "Efficiency: " & sleep_efficiency & "% <br/>"
                        details += "Restless " & restless_times & " times (" & restless_time.TotalMinutes & " min) <br/>"
                        details += "Awake " & awake_times & " times (" & awake_time.TotalMinutes & " min) <br/>"
                        details += "Time to fall asleep: " & time_to_fall_asleep.TotalMinutes & " min"
                        details &= "</div>"

                        ' The detail string is refreshed only together with a change in
                        ' efficiency.
                        If sleep_new <> sleep_current Then
                            utils.hs.SetDeviceString(sleep_ref, details, False)
                            utils.hs.SetDeviceValueByRef(sleep_ref, sleep_efficiency, True)
                        End If

                    End If

                Case DeviceTypes.Sleep_Time_asleep
                    If Use_Sleep_Time_asleep AndAlso got_sleep Then
                        Dim asleep_ref As Integer = GetChildDeviceReference(root, e)
                        Dim asleep_current As Double = utils.hs.DeviceValue(asleep_ref)
                        If asleep.TotalMinutes <> asleep_current Then
                            ' The value is total minutes, and the string shows the TimeSpan's
                            ' hours and minutes, e.g. "7h 0m".
                            utils.hs.SetDeviceString(asleep_ref, asleep.ToString("h'h 'm'm'"), False)
                            utils.hs.SetDeviceValueByRef(asleep_ref, asleep.TotalMinutes, True)
                        End If
                    End If
                Case DeviceTypes.Sleep_Start
                    If Use_Sleep_Start AndAlso got_sleep Then
                        Dim bed_ref As Integer = GetChildDeviceReference(root, e)
                        Dim bed_current As Double = utils.hs.DeviceValue(bed_ref)
                        Dim bed_new As Double = 0
                        ' Same minutes-since-midnight encoding as Sleep_End, taken from the
                        ' recorded start time.
                        bed_new = sleep_start_time.Minute + (sleep_start_time.Hour * 60)
                        If bed_new <> bed_current Then
                            utils.hs.SetDeviceString(bed_ref, sleep_start_time.ToLongTimeString, False)
                            utils.hs.SetDeviceValueByRef(bed_ref, bed_new, True)
                        End If

                    End If
                Case DeviceTypes.Sleep_Time_in_bed
                    If Use_Sleep_Time_in_bed AndAlso got_sleep Then
                        Dim bed_ref As Integer = GetChildDeviceReference(root, e)
                        Dim bed_current As Double = utils.hs.DeviceValue(bed_ref)
                        If bed_time.TotalMinutes <> bed_current Then
                            utils.hs.SetDeviceString(bed_ref, bed_time.ToString("h'h 'm'm'"), False)
                            utils.hs.SetDeviceValueByRef(bed_ref, bed_time.TotalMinutes, True)
                        End If
                    End If
                Case DeviceTypes.HeartRate_Fat_Burn_Time
                    ' Use_HeartRate gates the zone devices and the resting device together; zone
                    ' values are stored in minutes.
                    If Use_HeartRate AndAlso got_heart_rate Then
                        Dim hr_ref As Integer = GetChildDeviceReference(root, e)
                        Dim hr_current As Double = utils.hs.DeviceValue(hr_ref)
                        If FatBurnHeartRate.TotalMinutes <> hr_current Then
                            utils.hs.SetDeviceString(hr_ref, FatBurnHeartRate.ToString("h'h 'm'm'"), False)
                            utils.hs.SetDeviceValueByRef(hr_ref, FatBurnHeartRate.TotalMinutes, True)
                        End If
                    End If
                Case DeviceTypes.HeartRate_Cardio_Time
                    If Use_HeartRate AndAlso got_heart_rate Then
                        Dim hr_cardio_ref As Integer = GetChildDeviceReference(root, e)
                        Dim hr_cardio_current As Double = utils.hs.DeviceValue(hr_cardio_ref)
                        If CardioHeartRate.TotalMinutes <> hr_cardio_current Then
                            utils.hs.SetDeviceString(hr_cardio_ref, CardioHeartRate.ToString("h'h 'm'm'"), False)
                            utils.hs.SetDeviceValueByRef(hr_cardio_ref, CardioHeartRate.TotalMinutes, True)
                        End If
                    End If
                Case DeviceTypes.HeartRate_Peak_Time
                    If Use_HeartRate AndAlso got_heart_rate Then
                        Dim hr_peak_ref As Integer = GetChildDeviceReference(root, e)
                        Dim hr_peak_current As Double = utils.hs.DeviceValue(hr_peak_ref)
                        If PeakHeartRate.TotalMinutes <> hr_peak_current Then
                            utils.hs.SetDeviceString(hr_peak_ref, PeakHeartRate.ToString("h'h 'm'm'"), False)
                            utils.hs.SetDeviceValueByRef(hr_peak_ref, PeakHeartRate.TotalMinutes, True)
                        End If
                    End If
                Case DeviceTypes.HeartRate_Resting
                    If Use_HeartRate AndAlso got_heart_rate Then
                        Dim hr_resting_ref As Integer = GetChildDeviceReference(root, e)
                        Dim hr_resting_current As Double = utils.hs.DeviceValue(hr_resting_ref)
                        ' The resting rate is stored as beats per minute, with " BPM" appended in
                        ' the string.
                        If RestingHeartRate <> hr_resting_current Then
                            utils.hs.SetDeviceString(hr_resting_ref, RestingHeartRate & " BPM", False)
                            utils.hs.SetDeviceValueByRef(hr_resting_ref, RestingHeartRate, True)
                        End If

                    End If


            End Select
        Next

    End Sub

End Class

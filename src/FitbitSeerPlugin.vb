Imports System.Text
Imports System.Timers
Imports System.Web
Imports Fitbit.Api.Portable
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The plug-in itself, behind HSPI: settings, the settings page, the account devices and the timer
''' that fills them. It defines no triggers or actions.
''' </summary>
Public Class FitbitSeerPlugin
    ''' <summary>
    ''' Built in InitIO with the page name FitbitSeerConfig; GetPagePlugin and PostBackProc hand
    ''' their calls straight to it, so both need InitIO to have run first.
    ''' </summary>
    Private _config As web_config
    ''' <summary>
    ''' Created and started in InitIO; RestartTimer needs it to exist, while ShutdownIO also accepts
    ''' it still being Nothing.
    ''' </summary>
    Private _timer As Timer

    ''' <summary>Also the name of the INI file, FitbitSeer.ini.</summary>
    Public ReadOnly Property Name As String = "FitbitSeer"
    Public ReadOnly Property AccessLevel As Integer = 1
    Public Property Settings As Settings

    ''' <summary>The plug-in's Fitbit app, from section "Fitbit" of FitbitSeer.ini.</summary>
    Public ReadOnly Property AppCredentials As FitbitAppCredentials
        Get
            ' A new object is built on each read, so edits to the INI file take effect at the next
            ' use; a missing key gives an empty string.
            Return New FitbitAppCredentials With {
                .ClientId = hs.GetINISetting("Fitbit", "ClientId", "", Name & ".ini"),
                .ClientSecret = hs.GetINISetting("Fitbit", "ClientSecret", "", Name & ".ini")
            }
        End Get
    End Property

#Region "Start, stop and timer"
    ''' <summary>
    ''' HomeSeer calls this after the plug-in connects. Settings must be built first because the
    ''' timer reads its interval from them, and the page is registered under the same name the
    ''' web_config was given. The empty string returned tells HomeSeer that start-up succeeded; port
    ''' is not used.
    ''' </summary>
    Public Function InitIO(port As String) As String
        Settings = New Settings()
        _config = New web_config(Name & "Config")
        hs.RegisterPage(Name & "Config", Name, utils.instance)
        ' System.Timers.Timer counts in milliseconds and, with AutoReset left at its default of
        ' true, raises Elapsed on a thread-pool thread every interval, even while an earlier
        ' update is still running.
        _timer = New Timer(Settings.TimerInterval)
        AddHandler _timer.Elapsed, AddressOf TimerElapsed
        _timer.Start()
        Return ""
    End Function

    ''' <summary>Applies a new Settings.TimerInterval to the running timer.</summary>
    Public Sub RestartTimer()
        ' Setting Interval on a started System.Timers.Timer restarts its count, so the next update
        ' comes one full new interval after this call.
        _timer.Interval = Settings.TimerInterval
    End Sub

    Public Sub ShutdownIO()
        _timer?.Stop()
        Log("Shutting down")
    End Sub

    ''' <summary>Updates every root device of this plug-in that holds a FitbitSetup.</summary>
    Private Sub TimerElapsed(sender As Object, e As ElapsedEventArgs)
        If Settings.LogTimerElapsed Then Log("Timer elapsed, updating the Fitbit accounts")
        ' Devices lists every HomeSeer device on each tick. The next line keeps only roots whose
        ' Interface is this plug-in, so child devices and other plug-ins' devices are skipped, and
        ' a root with no stored FitbitSetup is passed over.
        For Each device In Devices
            If device.Interface(hs) <> Name OrElse device.Relationship(hs) <> Enums.eRelationship.Parent_Root Then Continue For
            Dim setup = FitbitSetup.GetRootData(device.Ref(hs))
            If setup IsNot Nothing Then setup.UpdateData(device.Ref(hs))
        Next
    End Sub
#End Region

#Region "Pages"
    Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Return _config.GetPagePlugin(pageName, user, userRights, queryString)
    End Function

    Public Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Return _config.postBackProc(pageName, data, user, userRights)
    End Function

    ''' <summary>
    ''' A root shows the account's state, the authorization link, the code box and the data check
    ''' boxes; a child shows its data type. newDevice (HomeSeer's Add Device) makes ref a root first.
    ''' </summary>
    Public Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        ' HomeSeer's Add Device hands over a blank device, so it is turned into a root with a
        ' fresh FitbitSetup before anything reads it; without this, GetRootData below would find
        ' no setup and the page would be empty.
        If newDevice Then MakeRootDevice(ref)
        Dim device As DeviceClass = hs.GetDeviceByRef(ref)
        If device.Relationship(hs) = Enums.eRelationship.Child Then
            ' Underscores in the data type's name become spaces, so a value named A_B shows as
            ' "Fitbit data: A B".
            Return "<p>Fitbit data: " & FitbitSetup.GetChildData(ref).ToString().Replace("_", " ") & "</p>"
        End If
        Dim setup = FitbitSetup.GetRootData(ref)
        If setup Is Nothing Then Return ""

        ' These controls post to ConfigDevicePost under the page name DeviceUtility, and the ids
        ' AuthorizationCode and VerifyCode are the exact keys it reads, so renaming one here means
        ' renaming it there.
        Dim code As New clsJQuery.jqTextBox("AuthorizationCode", "", "", "DeviceUtility", 40, True)
        Dim verify As New clsJQuery.jqButton("VerifyCode", "Verify code", "DeviceUtility", True)
        Dim save As New clsJQuery.jqButton("SaveData", "Save", "DeviceUtility", True)
        Dim html As New StringBuilder("<table>")
        html.Append("<tr class='tableheader'><td>" & Name & " account</td></tr>")
        ' The account name is HTML-encoded and the URL attribute-encoded, so quotes or angle
        ' brackets in them cannot break the markup.
        html.Append("<tr><td class='tablerowodd'>" & If(setup.IsAuthenticated(), "Authenticated as " & HttpUtility.HtmlEncode(setup.Name), "Not authenticated") & "</td></tr>")
        html.Append("<tr><td class='tablerowodd'><a href='" & HttpUtility.HtmlAttributeEncode(setup.GetAuthenticateURL()) & "' target='_blank'>Authorize the account at Fitbit</a>, " &
                    "then enter the code from the address it sends you to: " & code.Build() & verify.Build() & "</td></tr>")
        html.Append("<tr class='tableheader'><td>Data to show</td></tr>")
        html.Append(setup.CreatePropertyHTML())
        html.Append("<tr><td>" & save.Build() & "</td></tr></table>")
        Return html.ToString()
    End Function

    ''' <summary>Verifies the authorization code (VerifyCode) and stores the check boxes; the page stays.</summary>
    Public Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        ' data is the form as a URL-encoded string; "id" names the control that posted, and the
        ' other keys carry the form's values.
        Dim parts = HttpUtility.ParseQueryString(data)
        Dim setup = FitbitSetup.GetRootData(ref)
        If setup Is Nothing Then Return Enums.ConfigDevicePostReturn.DoneAndCancelAndStay

        If parts("id") = "VerifyCode" Then
            ' .Result blocks this request until Fitbit answers; a failing call surfaces as an
            ' AggregateException rather than a False result.
            If setup.AuthenticationVerify(parts("AuthorizationCode")).Result Then
                Log("Account authorized: " & setup.Name)
            Else
                Log("The authorization code '" & parts("AuthorizationCode") & "' was not accepted by Fitbit.", LogType.Error)
            End If
        End If
        ' Runs on every post, Save or Verify. Each key chkX sets property X: chkX=checked sets it
        ' to True and any other value to False. AllKeys holds Nothing for a value posted without a
        ' name, hence the test.
        For Each key As String In parts.AllKeys
            If key IsNot Nothing AndAlso key.StartsWith("chk") Then setup.UpdateProperty(key.Substring(3), parts(key) = "checked")
        Next
        ' Saved after both the code check and the check boxes, so a new sign-in and the chosen
        ' data are stored together on the root.
        setup.SaveToRootRef(ref)
        Return Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
    End Function
#End Region

#Region "Devices"
    Public Function CreateRootDevice() As Integer
        Dim ref = hs.NewDeviceRef(Name & " account")
        MakeRootDevice(ref)
        Return ref
    End Function

    Private Sub MakeRootDevice(ref As Integer)
        SetUpDevice(ref, Enums.eRelationship.Parent_Root)
        ' Call lets a method be invoked on a new object in a statement; the fresh setup starts
        ' unauthenticated and is stored on the root at once.
        Call New FitbitSetup().SaveToRootRef(ref)
    End Sub

    ''' <summary>The child is found again by its subtype description, type.ToString().</summary>
    Public Function CreateChildDevice(rootref As Integer, type As FitbitSetup.DeviceTypes, accountName As String) As Integer
        ' The name joins account and type; for example, account X and type A_B give "X A B".
        Dim ref = hs.NewDeviceRef(accountName & " " & type.ToString().Replace("_", " "))
        Dim device = SetUpDevice(ref, Enums.eRelationship.Child)
        ' The subtype description keeps the unaltered enum name, unlike the device name, so the
        ' type can be read back from it exactly.
        device.DeviceType_Get(hs).Device_SubType_Description = type.ToString()
        ' The link is made in both directions: the child names its root here, and the root names
        ' the child on the next line.
        device.AssociatedDevice_Add(hs, rootref)
        hs.GetDeviceByRef(rootref).AssociatedDevice_Add(hs, ref)
        FitbitSetup.SetChildData(ref, type)
        Return ref
    End Function

    ''' <summary>
    ''' Setting Interface to Name is what TimerElapsed filters on, so a device set up without it
    ''' would never be updated.
    ''' </summary>
    Private Function SetUpDevice(ref As Integer, relationship As Enums.eRelationship) As DeviceClass
        Dim device As DeviceClass = hs.GetDeviceByRef(ref)
        device.Interface(hs) = Name
        device.Location(hs) = Settings.Location
        device.Location2(hs) = Settings.Location2
        device.Relationship(hs) = relationship
        Return device
    End Function

    ''' <summary>The devices have no controls.</summary>
    Public Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
    End Sub
#End Region

#Region "Triggers and actions: none are defined"
    Public Function ActionBuildUI(sUnique As String, actInfo As IPlugInAPI.strTrigActInfo) As String
        Return ""
    End Function
    Public Function ActionConfigured(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return False
    End Function
    Public Function ActionFormatUI(actInfo As IPlugInAPI.strTrigActInfo) As String
        Return ""
    End Function
    Public Function ActionName(actionNumber As Integer) As String
        Return ""
    End Function
    Public Function ActionProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Return New IPlugInAPI.strMultiReturn With {.sResult = ""}
    End Function
    Public Function ActionCount() As Integer
        Return 0
    End Function
    Public Function HandleAction(actInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return False
    End Function
    Public Function HasConditions(triggerNumber As Integer) As Boolean
        Return False
    End Function
    Public Function TriggerTrue(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return False
    End Function
    Public ReadOnly Property HasTriggers As Boolean = False
    Public Function SubTriggerCount(triggerNumber As Integer) As Integer
        Return 0
    End Function
    Public Function SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Return ""
    End Function
    Public Function TriggerBuildUI(sUnique As String, trigInfo As IPlugInAPI.strTrigActInfo) As String
        Return ""
    End Function
    Public Function TriggerConfigured(trigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return False
    End Function
    Public Function TriggerFormatUI(trigInfo As IPlugInAPI.strTrigActInfo) As String
        Return ""
    End Function
    Public Function TriggerName(triggerNumber As Integer) As String
        Return ""
    End Function
    Public Function TriggerProcessPostUI(postData As Specialized.NameValueCollection, trigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Return New IPlugInAPI.strMultiReturn With {.sResult = ""}
    End Function
    Public Function TriggerCount() As Integer
        Return 0
    End Function
#End Region
End Class

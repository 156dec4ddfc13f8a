Imports System.Diagnostics
Imports System.Net.Http
Imports HomeSeerAPI

Public Class SettingsPageTests
    Public Sub New()
        EnsureStarted()
    End Sub

    <Fact>
    Public Sub ProgramStartsWritesItsDefaultsListsThePageAndEndsOnCtrlC()
        Dim folder = Directory.CreateTempSubdirectory("fitbitseer-start").FullName
        Dim port = FreePort()
        ' The built plug-in runs as its own process in an empty folder. env with
        ' --default-signal=INT starts dotnet with SIGINT at its default handling, so the later
        ' kill acts like Ctrl+C.
        Dim start As New ProcessStartInfo("env", {"--default-signal=INT", "dotnet", Path.Combine(AppContext.BaseDirectory, "HSPI_FitbitSeer.dll")}) With {
            .WorkingDirectory = folder, .RedirectStandardOutput = True}
        ' A separate web port keeps this process apart from the in-process plug-in.
        start.Environment("HS_WEB_PORT") = port.ToString()
        Using program = Process.Start(start), http As New HttpClient
            ' Standard output is read from the start so the pipe cannot fill up and stall the
            ' process.
            Dim output = program.StandardOutput.ReadToEndAsync()
            Dim home = ""
            ' Requests fail until the server is up. Those errors are swallowed, and polling goes
            ' on for up to 30 seconds until the home page lists the settings page.
            WaitFor(Function()
                        Try
                            home = http.GetStringAsync("http://localhost:" & port & "/").Result
                        Catch
                        End Try
                        Return home.Contains("FitbitSeerConfig")
                    End Function, 30)
            ' Because it starts in an empty folder, the program writes a default ini whose
            ' location is FitbitSeer.
            Assert.Contains("Location=FitbitSeer", File.ReadAllText(Path.Combine(folder, "Config", "FitbitSeer.ini")))
            ' SIGINT is sent with the system kill command. The program then gets 15 seconds to
            ' exit and must have logged its shutdown.
            Process.Start("kill", {"-INT", program.Id.ToString()}).WaitForExit()
            Assert.True(program.WaitForExit(15000))
            Assert.Contains("Shutting down", output.Result)
        End Using
    End Sub

    <Fact>
    Public Sub PageShowsTheLocationListsAndEveryControl()
        ' A device with both locations set gives each drop list an option to show.
        Dim lamp = utils.hs.GetDeviceByRef(utils.hs.NewDeviceRef("Lamp"))
        lamp.Location(utils.hs) = "Kitchen"
        lamp.Location2(utils.hs) = "Ground floor"
        Dim page = Hspi.GetPagePlugin("FitbitSeerConfig", "", 0, "")
        For Each part In {"oDropListLocation2", "<option value='Ground floor'>", "oTextboxLocation2", "oDropListLocation", "<option value='Kitchen'>",
                          "oTextboxLocation", "oCheckboxLogTimer", "oCheckboxDebugLogging", "oTimespanTimer", "oButtonAddAccount"}
            Assert.Contains(part, page)
        Next
    End Sub

    <Fact>
    Public Sub ChosenOrTypedLocationsAreStoredAndTheMessageIsClearedByThePageTimer()
        ' Choosing from the drop list and typing in the text box both store the location and put a
        ' message on the page. The starttimer in the answer tells the page to start polling.
        Dim answer = Post("id=oDropListLocation&DropListLocation=Kitchen")
        Assert.Contains("Location=Kitchen", IniText())
        Assert.Contains("New location: Kitchen", answer)
        Assert.Contains("starttimer", answer)
        Assert.Contains("New location2: Attic", Post("id=oTextboxLocation2&TextboxLocation2=Attic"))
        Assert.Contains("Location2=Attic", IniText())
        ' The first timer postback after a change keeps the message. The second clears it to an
        ' encoded &nbsp; and stops the page's timer.
        Assert.DoesNotContain("stoptimer", Post("id=timer"))
        answer = Post("id=timer")
        Assert.Contains("stoptimer", answer)
        Assert.Contains("""message"":""\u0026nbsp;""", answer)
    End Sub

    <Fact>
    Public Sub OnlyCheckedTurnsACheckBoxSettingOn()
        Post("id=oCheckboxDebugLogging&CheckboxDebugLogging=checked")
        Assert.Contains("DebugLog=True", IniText())
        ' A browser posts "on" for a box without a value, and that counts as off: only the literal
        ' "checked" sets True.
        Post("id=oCheckboxDebugLogging&CheckboxDebugLogging=on")
        Assert.Contains("DebugLog=False", IniText())
        Post("id=oCheckboxLogTimer&CheckboxLogTimer=checked")
        Assert.Contains("LogTimerElapsed=True", IniText())
    End Sub

    <Fact>
    Public Sub AnIntervalPostedWithAnyPostbackIsStoredAndTakenByTheRunningTimer()
        ' Timer logging is turned on so that each tick leaves a "Timer elapsed" line to count.
        Post("id=oCheckboxLogTimer&CheckboxLogTimer=checked")
        ' The interval rides on a plain timer postback and is stored in milliseconds, so 00:00:01
        ' becomes 1000.
        Post("id=timer&oTimespanTimer=00:00:01")
        Assert.Contains("TimerInterval=1000", IniText())
        ' An empty interval leaves the stored one unchanged.
        Post("id=timer&oTimespanTimer=")
        Assert.Contains("TimerInterval=1000", IniText())
        ' Splitting the log on the phrase gives one more piece than there are ticks. So two more
        ' pieces mean two new ticks within 5 seconds.
        Dim ticks = Function() LogText().Split("Timer elapsed").Length
        Dim before = ticks()
        WaitFor(Function() ticks() >= before + 2, 5)
    End Sub

    <Fact>
    Public Sub AddAccountMakesARootDeviceWhosePageAuthorizesAndChoosesData()
        ' A new account is a root device owned by this interface, with its own setup data. Its
        ' page offers the authorize link, the code box and the data-type boxes.
        Dim ref = AddAccount()
        Dim root = utils.hs.GetDeviceByRef(ref)
        Assert.Equal("FitbitSeer", root.Interface(utils.hs))
        Assert.Equal(Enums.eRelationship.Parent_Root, root.Relationship(utils.hs))
        Assert.NotNull(FitbitSetup.GetRootData(ref))
        Dim page = Hspi.ConfigDevice(ref, "", 0, False)
        For Each part In {"Not authenticated", "/oauth2/authorize?", "client_id=TESTAPP", "AuthorizationCode", "VerifyCode", "chkUse_Activity_Steps", "chkUse_HeartRate", "SaveData"}
            Assert.Contains(part, page)
        Next
    End Sub

    <Fact>
    Public Sub PluginMembersAreReachedByNameAndUnknownNamesAreLogged()
        ' Properties and functions are reached by their names as strings. An unknown name returns
        ' Nothing or is ignored, and it is logged instead of throwing.
        Assert.Equal("FitbitSeer", CStr(Hspi.PluginPropertyGet("Name", Nothing)))
        Hspi.PluginPropertySet("ActionAdvancedMode", True)
        Assert.True(Hspi.PluginPropertyGet("ActionAdvancedMode", Nothing))
        Assert.True(Hspi.PluginFunction("SupportsAddDevice", Nothing))
        Assert.Null(Hspi.PluginFunction("NoSuchMethod", Nothing))
        Assert.Contains("Method NoSuchMethod does not exist", LogText())
        Hspi.PluginPropertySet("NoSuchProperty", 1)
        Assert.Contains("Property NoSuchProperty does not exist", LogText())
    End Sub
End Class

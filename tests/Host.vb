Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the plug-in once through its own Main, in a temporary folder, with the Fitbit Web API
''' stand-in on a free loopback port serving three accounts: Ann (metric), Ned (not) and Pat, who
''' grants no profile.
''' </summary>
Public Module Host
    ''' <summary>
    ''' Collects everything the in-process plug-in writes to the console; the plug-in writes through
    ''' the synchronized wrapper below.
    ''' </summary>
    Private ReadOnly Output As New StringWriter
    ''' <summary>
    ''' TextWriter.Synchronized locks on the wrapper itself for each call. Because LogText locks the
    ''' same object, it reads a consistent snapshot while the plug-in thread writes.
    ''' </summary>
    Private ReadOnly SyncOutput As TextWriter = TextWriter.Synchronized(Output)
    ''' <summary>
    ''' One plug-in instance is shared by every test, so state such as settings and accounts carries
    ''' over from one test to the next.
    ''' </summary>
    Public ReadOnly Hspi As New HSPI
    ''' <summary>
    ''' Lazy runs Start at most once, even if two test classes are constructed at the same time, and
    ''' caches the result.
    ''' </summary>
    Private ReadOnly Started As New Lazy(Of Boolean)(AddressOf Start)

    ''' <summary>Every test class calls this first.</summary>
    Public Sub EnsureStarted()
        Assert.True(Started.Value)
    End Sub

    Private Function Start() As Boolean
        ' Relative paths below, in IniText and in the plug-in all resolve against this fresh
        ' folder, so each run starts with no leftover settings.
        Dim folder = Directory.CreateTempSubdirectory("fitbitseer").FullName
        Directory.SetCurrentDirectory(folder)
        Directory.CreateDirectory("Config")
        ' The settings tests look for client_id=TESTAPP in the authorize link, and this id also
        ' matches the clientId given to the server.
        File.WriteAllText("Config/FitbitSeer.ini", "[Fitbit]" & vbLf & "ClientId=TESTAPP" & vbLf & "ClientSecret=s3cret" & vbLf)
        ' Only Pat's account gets a scope inserted before its userId, and that scope leaves out
        ' profile.
        File.WriteAllText("accounts.json", "{""clientId"":""TESTAPP"",""clientSecret"":""s3cret"",""accounts"":[" &
            Account("ANN1", "Ann", "METRIC", 60, 9000, 8.4, 12) & "," & Account("NED1", "Ned", "en_US", 80, 4000, 10, 3) & "," &
            Account("PAT1", "Pat", "en_US", 70, 5000, 4, 1).Replace("{""userId""", "{""scope"":""activity heartrate sleep"",""userId""") & "]}")
        Dim fitbitPort = FreePort()
        ' The server is started and its URL is put in the environment before Main runs, so the
        ' plug-in finds both when it begins.
        FitbitServer.FitbitWebApi.Start("accounts.json", fitbitPort)
        Environment.SetEnvironmentVariable("FITBIT_API_URL", "http://localhost:" & fitbitPort & "/")
        Environment.SetEnvironmentVariable("HS_WEB_PORT", FreePort().ToString())
        ' Output is redirected before the program thread starts, so the program's first log lines
        ' are captured too.
        Console.SetOut(SyncOutput)
        ' A background thread doesn't keep the test process alive after the last test.
        Dim program As New Thread(Sub() Main.Main({})) With {.IsBackground = True}
        program.Start()
        ' Start returns only once the plug-in has its HomeSeer connection and settings and has
        ' logged the connection.
        WaitFor(Function() utils.hs IsNot Nothing AndAlso plugin.Settings IsNot Nothing AndAlso LogText().Contains("connected to HomeSeer"))
        Return True
    End Function

    ''' <summary>
    ''' Builds one account's JSON. The same unit string sets both the distance and weight units.
    ''' Everything except id, name, unit, weight, steps, distance and floors is the same for all
    ''' three accounts.
    ''' </summary>
    Private Function Account(id As String, name As String, unit As String, weight As Double, steps As Integer, km As Double, floors As Integer) As String
        Return "{""userId"":""" & id & """,""profile"":{""displayName"":""" & name & """,""weight"":" & weight & ",""distanceUnit"":""" & unit & """,""weightUnit"":""" & unit & """}," &
            """summary"":{""steps"":" & steps & ",""sedentaryMinutes"":600,""lightlyActiveMinutes"":100,""fairlyActiveMinutes"":20,""veryActiveMinutes"":15," &
            """distances"":[{""activity"":""total"",""distance"":" & km & "},{""activity"":""tracker"",""distance"":1}],""caloriesOut"":2100," &
            """heartRateZones"":[{""minutes"":1000},{""minutes"":90},{""minutes"":30},{""minutes"":5}],""restingHeartRate"":60}," &
            """floors"":" & floors & ",""sleep"":[{""startTime"":""2026-12-14T23:10:00"",""timeInBed"":480,""minutesAsleep"":420,""minutesToFallAsleep"":20," &
            """awakeCount"":2,""awakeDuration"":10,""restlessCount"":4,""restlessDuration"":15}]}"
    End Function

    ''' <summary>
    ''' Port 0 lets the system choose a free loopback port. The listener is stopped at once so the
    ''' caller can bind that port.
    ''' </summary>
    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>Everything the program wrote to the console (its log included).</summary>
    Public Function LogText() As String
        SyncLock SyncOutput
            Return Output.ToString()
        End SyncLock
    End Function

    ''' <summary>
    ''' Polls every 100 ms and throws TimeoutException once the deadline passes with the condition
    ''' still false. The default wait is 15 seconds.
    ''' </summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim deadline = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Throw New TimeoutException("Condition not met in " & seconds & " s")
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>A postback to the settings page, answered as HomeSeer hands it on.</summary>
    Public Function Post(data As String) As String
        ' The page name is the plug-in's name plus "Config", the same page the settings tests
        ' fetch as FitbitSeerConfig.
        Return Hspi.PostBackProc(plugin.Name & "Config", data, "", 0)
    End Function

    Public Function IniText() As String
        Return File.ReadAllText("Config/FitbitSeer.ini")
    End Function

    ''' <summary>Add account on the settings page; returns the new root's ref.</summary>
    Public Function AddAccount() As Integer
        ' The answer holds a link to the new device's utility page, and the ref number is taken
        ' from that link. CInt throws if no link matched.
        Return CInt(Regex.Match(Post("id=oButtonAddAccount"), "deviceutility\?ref=(\d+)").Groups(1).Value)
    End Function

    ''' <summary>Follows the device page's authorization link, signs in as userId and verifies the returned code.</summary>
    Public Sub Authorize(root As Integer, userId As String)
        ' Redirects are not followed, so the Location header carrying the code can be read.
        Using http As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})
            ' Links arrive HTML-encoded in the page, so they are decoded before use.
            Dim link = WebUtility.HtmlDecode(Regex.Match(Hspi.ConfigDevice(root, "", 0, False), "href='([^']*oauth2/authorize[^']*)'").Groups(1).Value)
            ' The sign-in page has one link per user; the one ending in this user id is chosen.
            Dim signIn = WebUtility.HtmlDecode(Regex.Match(http.GetStringAsync(link).Result, "href='([^']*user=" & userId & ")'").Groups(1).Value)
            ' The sign-in link may be relative, so it is resolved against the authorize URL.
            Dim redirect = http.GetAsync(New Uri(New Uri(link), signIn)).Result.Headers.Location.OriginalString
            Assert.StartsWith("http://localhost?code=", redirect)
            ' The code is the text between the first and second "=" of the redirect.
            Hspi.ConfigDevicePost(root, "id=VerifyCode&AuthorizationCode=" & redirect.Split("="c)(1), "", 0)
        End Using
    End Sub
End Module

' Stand-in for HomeSeer HS3 itself, run in the plug-in's own process: INI files under Config/ of the
' working folder, devices in memory, the log on the console, and a web server on localhost (port
' HS_WEB_PORT, default 8080) with the device list, the plug-in's registered pages and its device page.
Imports System.IO
Imports System.Net
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace HomeSeerStandIn

    Public Class HomeSeerApp
        Implements IHSApplication

        Private ReadOnly _plugin As IPlugInAPI
        Private ReadOnly _disconnect As Action
        Private ReadOnly _devices As New SortedDictionary(Of Integer, DeviceClass)
        Private ReadOnly _pages As New List(Of String)
        Private ReadOnly _iniLock As New Object
        Private _web As HttpListener

        Public Sub New(plugin As IPlugInAPI, disconnect As Action)
            _plugin = plugin
            _disconnect = disconnect
        End Sub

        ''' <summary>Starts the plug-in and the web server; Ctrl+C shuts the plug-in down and disconnects.</summary>
        Public Function Connect(pluginName As String, instance As String) As String Implements IHSApplication.Connect
            _plugin.InitIO("")
            Dim port = If(Environment.GetEnvironmentVariable("HS_WEB_PORT"), "8080")
            _web = New HttpListener()
            _web.Prefixes.Add("http://localhost:" & port & "/")
            _web.Start()
            Threading.Tasks.Task.Run(AddressOf Serve)
            AddHandler Console.CancelKeyPress, Sub(sender, e)
                                                   e.Cancel = True
                                                   _plugin.ShutdownIO()
                                                   _disconnect()
                                               End Sub
            WriteLog("HomeSeer", pluginName & " connected, web server on http://localhost:" & port & "/")
            Return ""
        End Function

        Friend Sub StopWeb()
            _web?.Close()
        End Sub

#Region "INI files"
        Private Shared Function IniPath(fileName As String) As String
            Return Path.Combine(Directory.GetCurrentDirectory(), "Config", fileName)
        End Function

        Private Shared Function IniLines(fileName As String) As List(Of String)
            Dim file = IniPath(fileName)
            Return If(IO.File.Exists(file), IO.File.ReadAllLines(file).ToList(), New List(Of String))
        End Function

        ''' <summary>The line index of key in section, and the index after the section's last line (-1 if no section).</summary>
        Private Shared Function FindKey(lines As List(Of String), section As String, key As String, ByRef sectionEnd As Integer) As Integer
            Dim inSection = False
            sectionEnd = -1
            For i = 0 To lines.Count - 1
                Dim line = lines(i).Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    inSection = String.Equals(line.Substring(1, line.Length - 2), section, StringComparison.OrdinalIgnoreCase)
                    If inSection Then sectionEnd = i + 1
                ElseIf inSection Then
                    If line <> "" Then sectionEnd = i + 1
                    Dim equals = line.IndexOf("="c)
                    If equals > 0 AndAlso String.Equals(line.Substring(0, equals).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return i
                End If
            Next
            Return -1
        End Function

        Public Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String Implements IHSApplication.GetINISetting
            SyncLock _iniLock
                Dim lines = IniLines(fileName)
                Dim index = FindKey(lines, section, key, 0)
                Return If(index < 0, defaultValue, lines(index).Substring(lines(index).IndexOf("="c) + 1).Trim())
            End SyncLock
        End Function

        Public Sub SaveINISetting(section As String, key As String, value As String, fileName As String) Implements IHSApplication.SaveINISetting
            SyncLock _iniLock
                Dim lines = IniLines(fileName)
                Dim sectionEnd As Integer
                Dim index = FindKey(lines, section, key, sectionEnd)
                If index >= 0 Then
                    lines(index) = key & "=" & value
                ElseIf sectionEnd >= 0 Then
                    lines.Insert(sectionEnd, key & "=" & value)
                Else
                    lines.AddRange({"[" & section & "]", key & "=" & value})
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(IniPath(fileName)))
                File.WriteAllLines(IniPath(fileName), lines)
            End SyncLock
        End Sub
#End Region

#Region "Log and pages"
        Public Sub WriteLog(logType As String, message As String) Implements IHSApplication.WriteLog
            Console.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & logType & ": " & message)
        End Sub

        Public Function RegisterPage(pageName As String, pluginName As String, instance As String) As String Implements IHSApplication.RegisterPage
            SyncLock _pages
                _pages.Add(pageName)
            End SyncLock
            Return ""
        End Function

        ''' <summary>
        ''' extraMeta and onBodyLoad are ignored here. HomeSeer puts extraMeta into the page head
        ''' and onBodyLoad into the body's load handler.
        ''' </summary>
        Public Function GetPageHeader(pageName As String, title As String, extraMeta As String, onBodyLoad As String, hideLinks As Boolean, noHeader As Boolean) As String Implements IHSApplication.GetPageHeader
            Return If(noHeader, "", "<h2>" & HttpUtility.HtmlEncode(title) & "</h2>") & If(hideLinks, "", "<p><a href='/'>Home</a></p>")
        End Function
#End Region

#Region "Devices"
        Public Function NewDeviceRef(name As String) As Integer Implements IHSApplication.NewDeviceRef
            SyncLock _devices
                Dim ref = If(_devices.Count = 0, 1, _devices.Keys.Max() + 1)
                _devices.Add(ref, New DeviceClass(ref, name))
                Return ref
            End SyncLock
        End Function

        Public Function GetDeviceByRef(ref As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
            SyncLock _devices
                Return If(_devices.ContainsKey(ref), _devices(ref), Nothing)
            End SyncLock
        End Function

        Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
            SyncLock _devices
                Return New clsDeviceEnumeration(_devices.Values.ToList())
            End SyncLock
        End Function

        ''' <summary>Devices live in memory only, so there is nothing to write.</summary>
        Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
        End Sub

        Public Function DeviceValue(ref As Integer) As Double Implements IHSApplication.DeviceValue
            Return GetDeviceByRef(ref).Value
        End Function

        ''' <summary>
        ''' The trigger argument is ignored here. The value and LastChange are simply stored, unlike
        ''' HomeSeer, where passing True lets the change fire events.
        ''' </summary>
        Public Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
            Dim device = GetDeviceByRef(ref)
            device.Value = value
            device.LastChange = Now
        End Sub

        Public Function DeviceString(ref As Integer) As String Implements IHSApplication.DeviceString
            Return GetDeviceByRef(ref).Text
        End Function

        Public Sub SetDeviceString(ref As Integer, text As String, reset As Boolean) Implements IHSApplication.SetDeviceString
            Dim device = GetDeviceByRef(ref)
            device.Text = text
            device.LastChange = Now
        End Sub

        Public Sub SetDeviceLastChange(ref As Integer, changed As Date) Implements IHSApplication.SetDeviceLastChange
            GetDeviceByRef(ref).LastChange = changed
        End Sub
#End Region

#Region "Web server"
        Private Sub Serve()
            Do While _web.IsListening
                Dim context As HttpListenerContext
                Try
                    context = _web.GetContext()
                Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                    Return
                End Try
                Threading.Tasks.Task.Run(Sub() Answer(context))
            Loop
        End Sub

        Private Sub Answer(context As HttpListenerContext)
            Dim request = context.Request
            Dim response = context.Response
            Try
                Dim body = New StreamReader(request.InputStream).ReadToEnd()
                Dim page = request.Url.AbsolutePath.Trim("/"c)
                Dim html As String
                Dim ref As Integer
                Integer.TryParse(request.QueryString("ref"), ref)
                If page = "" Then
                    html = HomePage()
                ElseIf page.Equals("adddevice", StringComparison.OrdinalIgnoreCase) Then
                    ref = NewDeviceRef("New device")
                    _plugin.ConfigDevice(ref, "", 0, True)
                    response.Redirect("/deviceutility?ref=" & ref)
                    html = ""
                ElseIf page.Equals("deviceutility", StringComparison.OrdinalIgnoreCase) AndAlso GetDeviceByRef(ref) IsNot Nothing Then
                    If request.HttpMethod = "POST" Then
                        _plugin.ConfigDevicePost(ref, body, "", 0)
                        html = Json.JsonSerializer.Serialize(New With {.commands = New With {.newpage = request.RawUrl}})
                    Else
                        html = DevicePage(GetDeviceByRef(ref))
                    End If
                ElseIf IsRegistered(page) Then
                    html = If(request.HttpMethod = "POST", _plugin.PostBackProc(page, body, "", 0), _plugin.GetPagePlugin(page, "", 0, request.Url.Query.TrimStart("?"c)))
                Else
                    response.StatusCode = 404
                    html = "Not found"
                End If
                response.ContentType = If(request.HttpMethod = "POST", "application/json", "text/html; charset=utf-8")
                Dim bytes = Encoding.UTF8.GetBytes(If(html, ""))
                response.OutputStream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                WriteLog("HomeSeer Error", request.RawUrl & ": " & ex.Message)
                response.StatusCode = 500
            End Try
            response.Close()
        End Sub

        Private Function IsRegistered(page As String) As Boolean
            SyncLock _pages
                Return _pages.Contains(page, StringComparer.OrdinalIgnoreCase)
            End SyncLock
        End Function

        Private Function HomePage() As String
            Dim html As New StringBuilder("<!DOCTYPE html><html><head><meta charset='utf-8'><title>HomeSeer</title></head><body><h2>Plug-in pages</h2><ul>")
            SyncLock _pages
                For Each page In _pages
                    html.Append("<li><a href='/" & page & "'>" & HttpUtility.HtmlEncode(page) & "</a></li>")
                Next
            End SyncLock
            html.Append("</ul><h2>Devices</h2><table border='1'><tr><th>Ref</th><th>Name</th><th>Floor (Location2)</th><th>Room (Location)</th><th>Value</th><th>Status</th><th>Last change</th></tr>")
            Dim devices = GetDeviceEnumerator()
            Do Until devices.Finished
                Dim device = devices.GetNext()
                html.Append("<tr><td>" & device.Ref(Me) & "</td><td><a href='/deviceutility?ref=" & device.Ref(Me) & "'>" & HttpUtility.HtmlEncode(device.Name(Me)) & "</a></td><td>" &
                    HttpUtility.HtmlEncode(device.Location2(Me)) & "</td><td>" & HttpUtility.HtmlEncode(device.Location(Me)) & "</td><td>" & device.Value & "</td><td>" & device.Text & "</td><td>" & device.LastChange & "</td></tr>")
            Loop
            html.Append("</table>")
            If _plugin.SupportsAddDevice() Then html.Append("<p><a href='/adddevice'>Add Device</a> (" & HttpUtility.HtmlEncode(_plugin.Name) & ")</p>")
            Return html.Append("</body></html>").ToString()
        End Function

        Private Function DevicePage(device As DeviceClass) As String
            Dim html As New StringBuilder("<!DOCTYPE html><html><head><meta charset='utf-8'><title>" & HttpUtility.HtmlEncode(device.Name(Me)) & "</title>" & Scheduler.clsPageBuilder.Script & "</head><body>")
            html.Append(GetPageHeader("deviceutility", device.Name(Me), "", "", False, False))
            html.Append("<p>Ref " & device.Ref(Me) & ", " & HttpUtility.HtmlEncode(device.Location2(Me) & " / " & device.Location(Me)) & ", value " & device.Value & "</p><div>" & device.Text & "</div><hr>")
            If _plugin.SupportsConfigDevice() AndAlso device.Interface(Me) = _plugin.Name Then html.Append(_plugin.ConfigDevice(device.Ref(Me), "", 0, False))
            Return html.Append("</body></html>").ToString()
        End Function
#End Region

    End Class

End Namespace

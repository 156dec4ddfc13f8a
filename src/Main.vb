Imports HomeSeerAPI
Imports HSCF

Public Module Main
    Public plugin As New FitbitSeerPlugin

    ''' <summary>
    ''' Arguments: server=&lt;HomeSeer host&gt; (default this machine) and instance=&lt;name&gt;. Runs until
    ''' HomeSeer disconnects.
    ''' </summary>
    Sub Main(args As String())
        ' Each argument is split at its first "=" only, so a value may itself hold "="; keys match
        ' in any case, and arguments without "=" are ignored.
        Dim server As String = "localhost"
        For Each arg In args
            Dim parts = arg.Split("="c, 2)
            If parts.Length < 2 Then Continue For
            Select Case parts(0).ToLowerInvariant()
                Case "server" : server = parts(1)
                Case "instance" : utils.instance = parts(1)
            End Select
        Next

        Dim hspi As New HSPI
        ' HomeSeer listens for plug-ins on port 10400; the HSPI object is handed over to receive
        ' HomeSeer's calls.
        Dim client As IScsServiceClient(Of IHSApplication) = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(server, 10400), hspi)
        client.Connect()
        ' utils.hs must be set before hs.Connect, since HomeSeer then calls into the plug-in,
        ' whose code uses hs.
        utils.hs = client.ServiceProxy
        utils.hs.Connect(plugin.Name, utils.instance)
        Console.WriteLine(plugin.Name & " connected to HomeSeer at " & server)

        ' Polling every 200 ms keeps the process alive until the connection drops.
        Do While client.CommunicationState = CommunicationStates.Connected
            Threading.Thread.Sleep(200)
        Loop
        Console.WriteLine(plugin.Name & " disconnected")
    End Sub
End Module

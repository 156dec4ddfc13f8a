' Stand-in for HomeSeer's HSCF connection library. Connecting does not open a socket: it starts the
' in-process HomeSeer stand-in (HomeSeerStandIn.HomeSeerApp) with the plug-in object handed in.
Imports HomeSeerAPI

Namespace HSCF

    Public Enum CommunicationStates
        Disconnected
        Connected
    End Enum

    Public Class ScsTcpEndPoint
        Public ReadOnly Property Address As String
        Public ReadOnly Property Port As Integer
        Public Sub New(address As String, port As Integer)
            Me.Address = address
            Me.Port = port
        End Sub
    End Class

    Public Interface IScsServiceClient(Of T)
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property ServiceProxy As T
        ReadOnly Property CommunicationState As CommunicationStates
    End Interface

    Public Class ScsServiceClientBuilder
        ''' <summary>
        ''' endPoint is ignored, so the server= argument has no effect here; the HSCF client
        ''' connects to that host and port over TCP.
        ''' </summary>
        Public Shared Function CreateClient(Of T)(endPoint As ScsTcpEndPoint, clientObject As Object) As IScsServiceClient(Of T)
            Return New ServiceClient(Of T)(DirectCast(clientObject, IPlugInAPI))
        End Function
    End Class

    Friend Class ServiceClient(Of T)
        Implements IScsServiceClient(Of T)
        Private ReadOnly _plugin As IPlugInAPI
        Private _host As HomeSeerStandIn.HomeSeerApp

        Public Sub New(plugin As IPlugInAPI)
            _plugin = plugin
        End Sub

        Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                Return DirectCast(CObj(_host), T)
            End Get
        End Property

        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            _host = New HomeSeerStandIn.HomeSeerApp(_plugin, AddressOf Disconnect)
            _CommunicationState = CommunicationStates.Connected
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            _host?.StopWeb()
            _CommunicationState = CommunicationStates.Disconnected
        End Sub
    End Class

End Namespace

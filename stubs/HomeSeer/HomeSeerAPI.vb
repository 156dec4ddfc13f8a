' Stand-in for HomeSeer HS3's HomeSeerAPI assembly: only the types and members the plug-in calls.
Namespace HomeSeerAPI

    Public Class Enums
        Public Enum eCapabilities
            CA_IO = 1
        End Enum
        Public Enum HSEvent
            CONFIG_CHANGE = 2
            STRING_CHANGE = 4
            VALUE_CHANGE = 8
        End Enum
        Public Enum ConfigDevicePostReturn
            DoneAndCancelAndStay = 5
        End Enum
        Public Enum eRelationship
            Not_Set = 0
            Parent_Root = 2
            Child = 4
        End Enum
    End Class

    Namespace CAPI
        ''' <summary>
        ''' CAPIControl has no members in this stub, whereas HomeSeer's class carries the control
        ''' request a plug-in reads in SetIOMulti, such as the device reference and the value or
        ''' string to set.
        ''' </summary>
        Public Class CAPIControl
        End Class
    End Namespace

    Public Class SearchReturn
    End Class

    Public Class DeviceTypeInfo
        ''' <summary>
        ''' This stub's DeviceTypeInfo holds only the subtype description, while HomeSeer's
        ''' DeviceTypeInfo also has fields for the device API, type and subtype.
        ''' </summary>
        Public Property Device_SubType_Description As String = ""
    End Class

    ''' <summary>Named objects a plug-in keeps on a device.</summary>
    Public Class clsPlugExtraData
        Private ReadOnly _named As New Dictionary(Of String, Object)
        Public Function GetNamed(name As String) As Object
            SyncLock _named
                Return If(_named.ContainsKey(name), _named(name), Nothing)
            End SyncLock
        End Function
        Public Function AddNamed(name As String, value As Object) As Boolean
            SyncLock _named
                Return _named.TryAdd(name, value)
            End SyncLock
        End Function
        Public Function RemoveNamed(name As String) As Boolean
            SyncLock _named
                Return _named.Remove(name)
            End SyncLock
        End Function
    End Class

    Public Class clsDeviceEnumeration
        Private ReadOnly _devices As Queue(Of Scheduler.Classes.DeviceClass)
        Friend Sub New(devices As IEnumerable(Of Scheduler.Classes.DeviceClass))
            _devices = New Queue(Of Scheduler.Classes.DeviceClass)(devices)
        End Sub
        Public ReadOnly Property Finished As Boolean
            Get
                Return _devices.Count = 0
            End Get
        End Property
        Public Function GetNext() As Scheduler.Classes.DeviceClass
            Return If(Finished, Nothing, _devices.Dequeue())
        End Function
    End Class

    Public Interface IHSApplication
        Function Connect(pluginName As String, instance As String) As String
        Function GetINISetting(section As String, key As String, defaultValue As String, fileName As String) As String
        Sub SaveINISetting(section As String, key As String, value As String, fileName As String)
        Sub WriteLog(logType As String, message As String)
        Function RegisterPage(pageName As String, pluginName As String, instance As String) As String
        Function GetPageHeader(pageName As String, title As String, extraMeta As String, onBodyLoad As String, hideLinks As Boolean, noHeader As Boolean) As String
        Function NewDeviceRef(name As String) As Integer
        Function GetDeviceByRef(ref As Integer) As Scheduler.Classes.DeviceClass
        Function GetDeviceEnumerator() As clsDeviceEnumeration
        Sub SaveEventsDevices()
        Function DeviceValue(ref As Integer) As Double
        Sub SetDeviceValueByRef(ref As Integer, value As Double, trigger As Boolean)
        Function DeviceString(ref As Integer) As String
        Sub SetDeviceString(ref As Integer, text As String, reset As Boolean)
        Sub SetDeviceLastChange(ref As Integer, changed As Date)
    End Interface

    Public Interface IPlugInAPI
        Enum enumInterfaceStatus
            OK = 0
        End Enum
        Structure strInterfaceStatus
            Public intStatus As enumInterfaceStatus
            Public sStatus As String
        End Structure
        Structure PollResultInfo
            Public Value As Double
        End Structure
        Structure strTrigActInfo
            Public UID As Integer
        End Structure
        Structure strMultiReturn
            Public sResult As String
        End Structure

        Function PluginFunction(proc As String, parms() As Object) As Object
        Function PluginPropertyGet(proc As String, parms() As Object) As Object
        Sub PluginPropertySet(proc As String, value As Object)
        ReadOnly Property Name As String
        ReadOnly Property HSCOMPort As Boolean
        Function Capabilities() As Integer
        Function AccessLevel() As Integer
        Function InterfaceStatus() As strInterfaceStatus
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function InstanceFriendlyName() As String
        Function InitIO(port As String) As String
        Function RaisesGenericCallbacks() As Boolean
        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
        Sub ShutdownIO()
        Sub HSEvent(eventType As Enums.HSEvent, parms() As Object)
        Function PollDevice(dvref As Integer) As PollResultInfo
        Function GenPage(link As String) As String
        Function PagePut(data As String) As String
        Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Function SupportsAddDevice() As Boolean
        Property ActionAdvancedMode As Boolean
        Function ActionBuildUI(sUnique As String, actInfo As strTrigActInfo) As String
        Function ActionConfigured(actInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(actInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function ActionFormatUI(actInfo As strTrigActInfo) As String
        ReadOnly Property ActionName(actionNumber As Integer) As String
        Function ActionProcessPostUI(postData As NameValueCollection, trigInfoIn As strTrigActInfo) As strMultiReturn
        Function ActionCount() As Integer
        Property Condition(trigInfo As strTrigActInfo) As Boolean
        Function HandleAction(actInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(triggerNumber As Integer) As Boolean
        Function TriggerTrue(trigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasTriggers As Boolean
        ReadOnly Property SubTriggerCount(triggerNumber As Integer) As Integer
        ReadOnly Property SubTriggerName(triggerNumber As Integer, subTriggerNumber As Integer) As String
        Function TriggerBuildUI(sUnique As String, trigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerConfigured(trigInfo As strTrigActInfo) As Boolean
        Function TriggerReferencesDevice(trigInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function TriggerFormatUI(trigInfo As strTrigActInfo) As String
        ReadOnly Property TriggerName(triggerNumber As Integer) As String
        Function TriggerProcessPostUI(postData As NameValueCollection, trigInfoIn As strTrigActInfo) As strMultiReturn
        ReadOnly Property TriggerCount As Integer
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function Search(searchString As String, regEx As Boolean) As SearchReturn()
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
    End Interface

End Namespace

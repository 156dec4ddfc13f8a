' Implements the HomeSeer IPlugInAPI contract so the host can drive the plugin. Nearly every
' member forwards its arguments unchanged to the shared plugin object and returns its answer,
' while the rest reply with fixed values such as False, Nothing or an OK status. PluginFunction,
' PluginPropertyGet and PluginPropertySet reach public members of this class by name through
' reflection, logging and returning Nothing when the lookup or call fails. The only state held
' here is two booleans backing ActionAdvancedMode and Condition.
Imports Scheduler
Imports HomeSeerAPI

Public Class HSPI
    Implements HomeSeerAPI.IPlugInAPI

    ''' <summary>
    ''' Backing value for ActionAdvancedMode; it stays in this class and is not passed to plugin.
    ''' </summary>
    Dim _actionAdvancedMode As Boolean
    ''' <summary>
    ''' Backing value for Condition, shared by every trigger because the Condition property ignores
    ''' its TrigInfo argument.
    ''' </summary>
    Dim _condition As Boolean

#Region "Constructor"

#End Region

    ''' <summary>
    ''' Calls a public method of this class named by proc, with parms as its arguments, and returns
    ''' its result. A missing name is logged and yields Nothing, and any exception from lookup or
    ''' call is logged and also yields Nothing, so callers cannot tell a failure from a method that
    ''' returned Nothing.
    ''' </summary>
    Public Function PluginFunction(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginFunction
        Try
            ' The name match is case-sensitive and covers public instance and static methods; a
            ' name with several overloads throws AmbiguousMatchException, which the Catch logs.
            Dim method = Me.GetType().GetMethod(proc)
            If method Is Nothing Then
                Call Log("Method " & proc & " does not exist in this plugin.", LogType.Error)
                Return Nothing
            End If
            ' parms must match the method's parameter count and types, or Invoke throws. An
            ' exception raised inside the method arrives wrapped in TargetInvocationException, so
            ' the logged text is the wrapper's message and the original is in InnerException.
            Return method.Invoke(Me, parms)
        Catch ex As Exception
            Call Log("Error in PluginProc: " & ex.Message, LogType.Error)
        End Try
        Return Nothing
    End Function
    Public Function PluginPropertyGet(proc As String, parms() As Object) As Object Implements IPlugInAPI.PluginPropertyGet
        Try
            Dim propertyInfo = Me.GetType().GetProperty(proc)
            If propertyInfo Is Nothing Then
                Call Log("Property " & proc & " does not exist in this plugin.", LogType.Error)
                Return Nothing
            End If
            ' parms is the index list: Nothing or empty for a plain property such as
            ' ActionAdvancedMode, and one value per parameter for an indexed one, e.g. {3} for
            ' ActionName(3). A wrong count throws and is logged.
            Return propertyInfo.GetValue(Me, parms)
        Catch ex As Exception
            Call Log("Error in PluginPropertyGet: " & ex.Message, LogType.Error)
        End Try
        Return Nothing
    End Function
    Sub PluginPropertySet(proc As String, value As Object) Implements IPlugInAPI.PluginPropertySet
        Try
            Dim propertyInfo = Me.GetType().GetProperty(proc)
            If propertyInfo Is Nothing Then
                Call Log("Property " & proc & " does not exist in this plugin.", LogType.Error)
                Return
            End If
            ' The index argument is Nothing, so only non-indexed properties can be set this way.
            ' Condition, which takes a TrigInfo, throws and is logged, as does a value not
            ' assignable to the property type or a ReadOnly property such as Name.
            propertyInfo.SetValue(Me, value, Nothing)
        Catch ex As Exception
            Call Log("Error in PluginPropertySet: " & ex.Message, LogType.Error)
        End Try
    End Sub

#Region "Interfaces"
    ReadOnly Property Name As String Implements HomeSeerAPI.IPlugInAPI.Name
        Get
            Return plugin.Name
        End Get
    End Property
    ReadOnly Property HSCOMPort As Boolean Implements HomeSeerAPI.IPlugInAPI.HSCOMPort
        Get
            Return False
        End Get
    End Property
    Function Capabilities() As Integer Implements HomeSeerAPI.IPlugInAPI.Capabilities
        ' Returns only the CA_IO flag from eCapabilities.
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function
    Function AccessLevel() As Integer Implements HomeSeerAPI.IPlugInAPI.AccessLevel
        Return plugin.AccessLevel
    End Function
    Function InterfaceStatus() As IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        ' The status is OK on every call; nothing here checks the plugin's actual state.
        Dim status As New IPlugInAPI.strInterfaceStatus With {
            .intStatus = IPlugInAPI.enumInterfaceStatus.OK
        }
        Return status
    End Function
    Function SupportsMultipleInstances() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstances
        Return False
    End Function
    Function SupportsMultipleInstancesSingleEXE() As Boolean Implements HomeSeerAPI.IPlugInAPI.SupportsMultipleInstancesSingleEXE
        Return False
    End Function
    Function InstanceFriendlyName() As String Implements HomeSeerAPI.IPlugInAPI.InstanceFriendlyName
        ' Empty name, matching the False answers about multiple instances above.
        Return ""
    End Function
    Function InitIO(ByVal port As String) As String Implements HomeSeerAPI.IPlugInAPI.InitIO
        ' Startup is delegated entirely; whatever string plugin.InitIO returns goes back
        ' unchanged.
        Return plugin.InitIO(port)
    End Function
    Public Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
        Return True
    End Function
    Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of CAPI.CAPIControl)) Implements HomeSeerAPI.IPlugInAPI.SetIOMulti
        plugin.SetIOMulti(colSend)
    End Sub
    Sub ShutdownIO() Implements HomeSeerAPI.IPlugInAPI.ShutdownIO
        plugin.ShutdownIO()
    End Sub
    Sub HSEvent(ByVal EventType As Enums.HSEvent, ByVal parms() As Object) Implements HomeSeerAPI.IPlugInAPI.HSEvent
        ' Writes only the event type to the console; parms is not read.
        Console.WriteLine("HSEvent: " & EventType.ToString)
        ' Every branch, including Case Else, is empty, so no event type leads to any further
        ' action.
        Select Case EventType
            Case Enums.HSEvent.VALUE_CHANGE
            Case Enums.HSEvent.STRING_CHANGE
            Case Enums.HSEvent.CONFIG_CHANGE
            Case Else
        End Select
    End Sub
    Function PollDevice(dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice
        ' Returns Nothing for any device reference instead of a PollResultInfo.
        Return Nothing
    End Function
    ''' <summary>
    ''' Pages from this class come only from GetPagePlugin and PostBackProc, which forward to
    ''' plugin; this method and PagePut return Nothing.
    ''' </summary>
    Function GenPage(link As String) As String Implements HomeSeerAPI.IPlugInAPI.GenPage
        Return Nothing
    End Function
    Function PagePut(ByVal data As String) As String Implements HomeSeerAPI.IPlugInAPI.PagePut
        Return Nothing
    End Function
    Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements HomeSeerAPI.IPlugInAPI.GetPagePlugin
        Return plugin.GetPagePlugin(pageName, user, userRights, queryString)
    End Function
    Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Return plugin.PostBackProc(pageName, data, user, userRights)
    End Function
    Public Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice
        Return True
    End Function
    ''' <summary>
    ''' Stored only in _actionAdvancedMode; nothing in this class passes it to plugin or reads it
    ''' elsewhere.
    ''' </summary>
    Property ActionAdvancedMode As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Set(value As Boolean)
            _actionAdvancedMode = value
        End Set
        Get
            Return _actionAdvancedMode
        End Get
    End Property
    Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
        Return plugin.ActionBuildUI(sUnique, ActInfo)
    End Function
    Function ActionConfigured(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Return plugin.ActionConfigured(ActInfo)
    End Function
    ''' <summary>
    ''' Answers False for every action and device reference without consulting plugin.
    ''' </summary>
    Public Function ActionReferencesDevice(ActInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
        Return False
    End Function
    Function ActionFormatUI(ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
        Return plugin.ActionFormatUI(ActInfo)
    End Function
    ReadOnly Property ActionName(ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return plugin.ActionName(ActionNumber)
        End Get
    End Property
    Function ActionProcessPostUI(PostData As Specialized.NameValueCollection, TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
        Return plugin.ActionProcessPostUI(PostData, TrigInfoIN)
    End Function
    Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return plugin.ActionCount()
    End Function

    ''' <summary>
    ''' Both accessors ignore TrigInfo, so setting the condition for one trigger changes the value
    ''' read for every other trigger.
    ''' </summary>
    Property Condition(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
        Set(value As Boolean)
            _condition = value
        End Set
        Get
            Return _condition
        End Get
    End Property
    Function HandleAction(ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Return plugin.HandleAction(ActInfo)
    End Function
    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return plugin.HasConditions(TriggerNumber)
        End Get
    End Property
    Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return plugin.TriggerTrue(TrigInfo)
    End Function
    ReadOnly Property HasTriggers As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return plugin.HasTriggers
        End Get
    End Property
    ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return plugin.SubTriggerCount(TriggerNumber)
        End Get
    End Property
    ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return plugin.SubTriggerName(TriggerNumber, SubTriggerNumber)
        End Get
    End Property
    Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
        Return plugin.TriggerBuildUI(sUnique, TrigInfo)
    End Function
    ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Return plugin.TriggerConfigured(TrigInfo)
        End Get
    End Property
    ''' <summary>
    ''' Like ActionReferencesDevice, this answers False for any trigger and device without
    ''' consulting plugin.
    ''' </summary>
    Function TriggerReferencesDevice(TrigInfo As IPlugInAPI.strTrigActInfo, dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function
    Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Return plugin.TriggerFormatUI(TrigInfo)
    End Function
    ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            Return plugin.TriggerName(TriggerNumber)
        End Get
    End Property
    Function TriggerProcessPostUI(ByVal PostData As Specialized.NameValueCollection, ByVal TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Return plugin.TriggerProcessPostUI(PostData, TrigInfoIn)
    End Function
    ReadOnly Property TriggerCount As Integer Implements IPlugInAPI.TriggerCount
        Get
            Return plugin.TriggerCount()
        End Get
    End Property
    ''' <summary>
    ''' Returns True while SupportsConfigDeviceAll returns False; the per-device pages themselves
    ''' come from plugin through ConfigDevice and ConfigDevicePost.
    ''' </summary>
    Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
        Return True
    End Function
    Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
        Return False
    End Function
    Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        Return plugin.ConfigDevicePost(ref, data, user, userRights)
    End Function
    Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        Return plugin.ConfigDevice(ref, user, userRights, newDevice)
    End Function
    Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As SearchReturn() Implements IPlugInAPI.Search
        ' Returns Nothing rather than an empty array for any search string and RegEx flag.
        Return Nothing
    End Function
    ''' <summary>
    ''' Accepts speech requests and does nothing with them.
    ''' </summary>
    Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String) Implements IPlugInAPI.SpeakIn
    End Sub
#End Region

End Class

Imports HomeSeerAPI
Imports Scheduler.Classes

Public Module utils
    Public hs As IHSApplication
    Public instance As String = ""
    Public currentPage As Scheduler.clsPageBuilder

    Public Enum LogType
        Normal
        Warning
        [Error]
        Debug
    End Enum

    ''' <summary>Every HomeSeer device.</summary>
    Public ReadOnly Property Devices As List(Of DeviceClass)
        Get
            ' A new list is built on every read by walking HomeSeer's enumerator to its end, so
            ' each caller pays for all devices every time; Nothing entries are skipped.
            Dim list As New List(Of DeviceClass)
            Dim enumerator As clsDeviceEnumeration = hs.GetDeviceEnumerator()
            Do Until enumerator.Finished
                Dim device = enumerator.GetNext()
                If device IsNot Nothing Then list.Add(device)
            Loop
            Return list
        End Get
    End Property

    ''' <summary>Debug lines are written only when Settings.DebugLog is on.</summary>
    Public Sub Log(message As String, Optional type As LogType = LogType.Normal)
        ' plugin.Settings is read only for Debug lines, so only those need InitIO to have run.
        If type = LogType.Debug AndAlso Not plugin.Settings.DebugLog Then Return
        ' The log source is the plug-in name plus the level, for example "FitbitSeer Error";
        ' Normal lines show just "FitbitSeer".
        hs.WriteLog(plugin.Name & If(type = LogType.Normal, "", " " & type.ToString()), message)
    End Sub

    Public Function PEDGet(ped As clsPlugExtraData, name As String) As Object
        Return ped.GetNamed(name)
    End Function

    ''' <summary>Adds value under name, replacing what was there.</summary>
    Public Sub PEDAdd(ped As clsPlugExtraData, name As String, value As Object)
        ' Removing first makes this a replace, so adding the same name twice leaves only the
        ' latest value.
        ped.RemoveNamed(name)
        ped.AddNamed(name, value)
    End Sub
End Module

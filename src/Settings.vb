' Holds six plugin settings. Each is requested through hs.GetINISetting from the "Settings"
' section of one INI file when an instance is constructed, with a default for each key. Every
' setter except TimerInterval passes its new value straight to hs.SaveINISetting, and Save passes
' all six. Because Load assigns through the properties, a Load also passes every value except
' TimerInterval back to hs.SaveINISetting.
Imports HomeSeerAPI

Public Class Settings
    Private _version As String
    Private _logTimerElapsed As Boolean
    Private _timerInterval As Integer
    Private _debugLog As Boolean
    Private _location As String
    Private _location2 As String

    Public Sub New()
        Load()
    End Sub
    Public Sub Load()
        ' The default is 5 * 60 * 1000 = 300000, five minutes if read as milliseconds.
        Me.TimerInterval = hs.GetINISetting("Settings", "TimerInterval", 5 * 60 * 1000, "FitbitSeer.ini")
        ' Both locations default to plugin.Name, so plugin must be set before a Settings is
        ' created.
        Me.Location = hs.GetINISetting("Settings", "Location", plugin.Name, "FitbitSeer.ini")
        Me.Location2 = hs.GetINISetting("Settings", "Location2", plugin.Name, "FitbitSeer.ini")
        Me.LogTimerElapsed = hs.GetINISetting("Settings", "LogTimerElapsed", False, "FitbitSeer.ini")
        Me.DebugLog = hs.GetINISetting("Settings", "DebugLog", False, "FitbitSeer.ini")
        Me.Version = hs.GetINISetting("Settings", "Version", "0.1.0.0", "FitbitSeer.ini")
    End Sub
    ''' <summary>
    ''' This is the only place TimerInterval reaches hs.SaveINISetting, so a changed interval needs
    ''' a call to Save.
    ''' </summary>
    Public Sub Save()
        hs.SaveINISetting("Settings", "TimerInterval", Me.TimerInterval, "FitbitSeer.ini")
        hs.SaveINISetting("Settings", "Location", Me.Location, "FitbitSeer.ini")
        hs.SaveINISetting("Settings", "Location2", Me.Location2, "FitbitSeer.ini")
        hs.SaveINISetting("Settings", "LogTimerElapsed", Me.LogTimerElapsed, "FitbitSeer.ini")
        hs.SaveINISetting("Settings", "DebugLog", Me.DebugLog, "FitbitSeer.ini")
        hs.SaveINISetting("Settings", "Version", Me.Version, "FitbitSeer.ini")
    End Sub

    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
            ' Passes Me.Version, which after the line above is already the new value.
            hs.SaveINISetting("Settings", "Version", Me.Version, "FitbitSeer.ini")
        End Set
    End Property
    Public Property LogTimerElapsed() As Boolean
        Get
            Return _logTimerElapsed
        End Get
        Set(ByVal value As Boolean)
            _logTimerElapsed = value
            hs.SaveINISetting("Settings", "LogTimerElapsed", _logTimerElapsed, "FitbitSeer.ini")
        End Set
    End Property
    Public Property TimerInterval As Integer
        Get
            Return _timerInterval
        End Get
        Set(ByVal value As Integer)
            ' Unlike the other setters, this one only stores the value.
            _timerInterval = value
        End Set
    End Property
    Public Property DebugLog() As Boolean
        Get
            Return _debugLog
        End Get
        Set(ByVal value As Boolean)
            _debugLog = value
            hs.SaveINISetting("Settings", "DebugLog", _debugLog, "FitbitSeer.ini")
        End Set
    End Property
    Public Property Location() As String
        Get
            Return _location
        End Get
        Set(ByVal value As String)
            _location = value
            hs.SaveINISetting("Settings", "Location", _location, "FitbitSeer.ini")
        End Set
    End Property
    Public Property Location2() As String
        Get
            Return _location2
        End Get
        Set(ByVal value As String)
            _location2 = value
            hs.SaveINISetting("Settings", "Location2", _location2, "FitbitSeer.ini")
        End Set
    End Property
End Class

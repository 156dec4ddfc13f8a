' Builds the plugin's settings web page and handles the AJAX postbacks its controls send.
' GetPagePlugin resets the page builder, writes the header, an error area and a timer postback
' handler, then inserts BuildContent's table. BuildContent calls each Build helper with Rebuilding
' false, which wraps every control in a div named after it. postBackProc picks a branch from the
' posted id, stores the setting and calls the same helper with Rebuilding true, which queues fresh
' HTML for that div. PostMessage shows a status line and starts the client timer, and the
' TimerEnabled flag makes that message outlive one timer postback before it is cleared.
Imports Scheduler
Imports System.Text
Imports System.Collections.Generic
Imports System.Web
Imports System.Linq

Public Class web_config
  Inherits clsPageBuilder
  ''' <summary>
  ''' Set by PostMessage and read by the "timer" postback: the first tick after a message only
  ''' clears this flag, and the next tick stops the timer and blanks the message.
  ''' </summary>
  Dim TimerEnabled As Boolean

  Public Sub New(pagename As String)
    MyBase.New(pagename)
  End Sub

  ''' <summary>
  ''' data is the URL-encoded postback; "id" holds the control id, which the Build helpers form as
  ''' "o" plus the control name, and each control's value arrives under its plain name.
  ''' </summary>
  Public Overrides Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
    Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(data)
    Dim controlName As String = parts("id")

    Select Case controlName
      Case "oTextbox1"
        Dim value As String = parts("Textbox1")
        PostMessage(value)
        BuildTextBox("Textbox1", True, value)
      Case "oCheckboxLogTimer"
        Console.WriteLine("oCheckboxLogTimer: " & parts("CheckboxLogTimer"))
        ' Only the exact string "checked" gives True; a missing key or any other value gives
        ' False.
        Dim logTimer As Boolean = IIf(parts("CheckboxLogTimer") = "checked", True, False)
        ' These settings are changed in memory only here; Settings.Save is called only in the
        ' timer-interval branch below.
        Main.plugin.Settings.LogTimerElapsed = logTimer
        BuildCheckbox("CheckboxLogTimer", True)
        PostMessage("Log timer: " & CStr(logTimer))
      Case "oCheckboxDebugLogging"
        Console.WriteLine("oCheckboxDebugLogging: " & parts("CheckboxDebugLogging"))
        Dim logging As Boolean = IIf(parts("CheckboxDebugLogging") = "checked", True, False)
        Main.plugin.Settings.DebugLog = logging
        BuildCheckbox("CheckboxDebugLogging", True)
        PostMessage("Debug logging: " & CStr(logging))
      Case "oDropListLocation"
        Dim value As String = parts("DropListLocation")
        Main.plugin.Settings.Location = value
        ' The drop list and the text box edit the same setting, so both are redrawn; the drop list
        ' reselects by matching the new Settings value.
        BuildTextBox("TextboxLocation", True, value)
        BuildDropList("DropListLocation", True)
        PostMessage("New location: " & value)
      Case "oTextboxLocation"
        Dim value As String = parts("TextboxLocation")
        Main.plugin.Settings.Location = value
        BuildTextBox("TextboxLocation", True, value)
        BuildDropList("DropListLocation", True)
        PostMessage("New location: " & value)
      Case "oDropListLocation2"
        Dim value As String = parts("DropListLocation2")
        Main.plugin.Settings.Location2 = value
        BuildTextBox("TextboxLocation2", True, value)
        BuildDropList("DropListLocation2", True)
        PostMessage("New location2: " & value)
      Case "oTextboxLocation2"
        Dim value As String = parts("TextboxLocation2")
        Main.plugin.Settings.Location2 = value
        BuildTextBox("TextboxLocation2", True, value)
        BuildDropList("DropListLocation2", True)
        PostMessage("New location2: " & value)
      Case "oButtonAddAccount"
        ' CreateRootDevice returns a device reference, and the browser is sent to the device
        ' utility page to edit it on this plugin's tab.
        Dim id As Integer = Main.plugin.CreateRootDevice()
        pageCommands.Add("newpage", "deviceutility?ref=" & id & "&edit=1&tab=" & Main.plugin.Name())
      Case "oButton1"
        pageCommands.Add("newpage", Main.plugin.Name & "Status")
      Case "timer"
        ' Messages posted earlier in this cycle set TimerEnabled, so this first tick just clears
        ' it and the message stays visible until the following tick.
        If TimerEnabled = True Then
          TimerEnabled = False
        Else
          pageCommands.Add("stoptimer", "")
          divToUpdate.Add("message", "&nbsp;")
        End If
    End Select

    ' Checked apart from the id switch, so any postback that carries this key updates the
    ' interval. Example: "00:05:30" parses to 330 seconds and is stored as 330000 ms.
    ' TimeSpan.Parse throws on text it cannot read, and CInt throws OverflowException for spans
    ' above about 24.8 days; neither is caught here.
    If parts("oTimespanTimer") IsNot Nothing Then
      Dim value = parts("oTimespanTimer")
      Console.WriteLine("oTimespanTimer: '" & value & "'")
      If value.Length > 0 Then
        Dim ts As TimeSpan = TimeSpan.Parse(value)
        Main.plugin.Settings.TimerInterval = CInt(ts.TotalSeconds * 1000)
        ' The interval is set before the restart so the restarted timer uses it, and only then is
        ' it saved.
        Main.plugin.RestartTimer()
        Main.plugin.Settings.Save()
        BuildTimespan("TimespanTimer", True)
        PostMessage("New timer: " & ts.ToString())
      End If
    End If

    Return MyBase.postBackProc(page, data, user, userRights)
  End Function

  Public Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
    Dim result As String
    Dim s As New StringBuilder
    Dim instanceString As String = ""

    Try
      ' reset clears builder state left from an earlier request before this page is built again.
      Me.reset()
      utils.currentPage = Me

      If queryString <> String.Empty Then
        Dim parts As Collections.Specialized.NameValueCollection = HttpUtility.ParseQueryString(queryString)
      End If

      ' When an instance name is set, it is appended to the header title as " - name".
      If utils.instance <> "" Then instanceString = " - " & utils.instance

      ' The plugin name is removed from pageName so it does not appear twice; for plugin "X" and
      ' page "XConfig" the title reads "X Config".
      s.Append("<title>" & Main.plugin.Name & " " & pageName.Replace(Main.plugin.Name, "") & "</title>")
      s.Append(utils.hs.GetPageHeader(pageName, Main.plugin.Name & " " & pageName.Replace(Main.plugin.Name, "") & instanceString, "", "", False, False))
      s.Append(clsPageBuilder.DivStart("pluginpage", ""))

      ' a message area for error messages from jquery ajax postback (optional, only needed if using AJAX calls to get data)
      s.Append(clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
      s.Append(clsPageBuilder.DivEnd)

      ' specify the callback for AJAX to update the page, postBackProc will be called in this plugin
      MyBase.RefreshIntervalMilliSeconds = 3000
      ' Registers the periodic AJAX post with id=timer, which reaches the "timer" branch of
      ' postBackProc.
      s.Append(AddAjaxHandlerPost("id=timer", pageName))

      s.Append(BuildContent())

      s.Append(clsPageBuilder.DivEnd)

      ' add the body html to the page
      MyBase.AddBody(s.ToString)

      ' return the full page
      result = MyBase.BuildPage()
    Catch ex As Exception
      ' Any exception becomes the page text itself instead of being rethrown.
      result = "ERROR in GetPagePlugin: " & ex.Message
    End Try

    Return result
  End Function

  Private Sub PostMessage(message As String)
    ' The message is HTML-encoded before it replaces the contents of the div with id 'message'
    ' that BuildContent writes.
    divToUpdate.Add("message", HttpUtility.HtmlEncode(message))
    pageCommands.Add("starttimer", "")
    Me.TimerEnabled = True
  End Sub

  Public Function BuildContent() As String
    Dim stb As New StringBuilder

    'Message area
    stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
    ' This 'message' div is the target of PostMessage and of the timer branch that resets it to a
    ' non-breaking space.
    stb.Append(" <tr><td width='1000' align='center' style='color:#FF0000; font-size:14pt; height:30px;'><strong><div id='message'>&nbsp;</div></strong></tr>")
    stb.Append(" </table>")

    stb.Append(" <table border='0' cellpadding='0' cellspacing='0' width='1000'>")
    stb.Append("  <tr class='tableheader'><td width='250'>" & Main.plugin.Name & "</td><td width='750'>Settings for the plugin</td></tr>")

    stb.Append("  <tr class='tableroweven'><td>Select default Floor for new devices (Location2):</td><td>" & BuildDropList("DropListLocation2", False) & "&nbsp;" & BuildTextBox("TextboxLocation2", False) & "</td></tr>")

    stb.Append("  <tr class='tableroweven'><td>Select default Room for new devices (Location):</td><td>" & BuildDropList("DropListLocation", False) & "&nbsp;" & BuildTextBox("TextboxLocation", False) & "</td></tr>")

    stb.Append("  <tr class='tablerowodd'><td>Write timer to the HomeSeer log:</td><td>" & BuildCheckbox("CheckboxLogTimer") & "</td></tr>")

    stb.Append("  <tr class='tablerowodd'><td>Debug logging:</td><td>" & BuildCheckbox("CheckboxDebugLogging") & "</td></tr>")

    stb.Append("  <tr class='tablerowodd'><td>Select the interval:</td><td>" & BuildTimespan("TimespanTimer") & "</td></tr>")

    stb.Append(" </table>")
    stb.Append("<br/><br/>")
    stb.Append("Add a new account:</br>")
    stb.Append(BuildButton("ButtonAddAccount"))
    stb.Append("<br/><br/>")
    stb.Append("<br/><br/>")

    Return stb.ToString
  End Function

  'The location wasn't validating, so I'm using a text box here. :(
  Public Function BuildTextBox(Name As String, _
                               Optional Rebuilding As Boolean = False, _
                               Optional Text As String = "") As String
    ' The control id gets the "o" prefix so postBackProc can tell which control posted; its value
    ' is posted under the plain name.
    Dim TextBoxObject As New clsJQuery.jqTextBox(Name, "", Text, Me.PageName, 20, False)
    Dim html As String = ""

    TextBoxObject.id = "o" & Name
    Select Case Name
      Case "TextboxLocation"
        ' Only the two location boxes take a default from settings; other names keep the Text
        ' argument.
        TextBoxObject.defaultText = Main.plugin.Settings.Location
      Case "TextboxLocation2"
        TextBoxObject.defaultText = Main.plugin.Settings.Location2
    End Select

    ' Rebuilding returns only the control and queues it for the existing Name_div; otherwise the
    ' control is wrapped in that div for the first page build.
    If (Rebuilding) Then
      html = TextBoxObject.Build()
      divToUpdate.Add(Name & "_div", html)
    Else
      html = "<div style='float: left;' " & " id='" & Name & "_div'>" & TextBoxObject.Build() & "</div>"
    End If

    Return html
  End Function

  Public Function BuildButton(Name As String, _
                     Optional Rebuilding As Boolean = False) As String
    Dim ButtonObject As New clsJQuery.jqButton(Name, "", Me.PageName, False)
    ' Buttons not named below keep the label "Submit"; Button1 is set not to submit the form.
    Dim Text As String = "Submit"
    Dim html As String = String.Empty

    Select Case Name
      Case "Button1"
        Text = "Go To Status Page"
        ButtonObject.submitForm = False
      Case "ButtonAddAccount"
        Text = "Add account"
    End Select

    ButtonObject.id = "o" & Name
    ButtonObject.label = Text
    html = ButtonObject.Build()

    If (Rebuilding) Then
      divToUpdate.Add(Name & "_div", html)
    Else
      html = "<div style='float: left;'" & " id='" & Name & "_div'>" & html & "</div>"
    End If

    Return html

  End Function

  Public Function BuildDropList(Name As String,
                            Optional Rebuilding As Boolean = False) As String
    Dim DropListObject As New clsJQuery.jqDropList(Name, Me.PageName, False)
    Dim Locations As New List(Of String)
    Dim SelectedValue As String = String.Empty
    Dim html As String

    DropListObject.id = "o" & Name
    ' autoPostBack sends the selection as soon as it changes, arriving in postBackProc as
    ' oDropListLocation or oDropListLocation2.
    DropListObject.autoPostBack = True

    Select Case Name
      Case "DropListLocation"
        ' Gathers each device's location through utils.hs, sorts them and keeps one copy of each
        ' name.
        Locations = (From device In utils.Devices
                     Select Value = device.Location(utils.hs)
                     Order By Value).Distinct.ToList
        SelectedValue = Main.plugin.Settings.Location
      Case "DropListLocation2"
        Locations = (From device In utils.Devices
                     Select Value = device.Location2(utils.hs)
                     Order By Value).Distinct.ToList
        SelectedValue = Main.plugin.Settings.Location2
    End Select

    ' A blank first entry is always present and marked selected; a later entry equal to the saved
    ' setting is marked too, while a setting not found in the list leaves only the blank selected.
    DropListObject.AddItem("", "", True)
    For Each location In Locations
      DropListObject.AddItem(location, location, location = SelectedValue)
    Next

    If (Rebuilding) Then
      html = DropListObject.Build()
      divToUpdate.Add(Name & "_div", html)
    Else
      html = "<div style='float: left;' " & " id='" & Name & "_div'>" & DropListObject.Build() & "</div>"
    End If

    Return html

  End Function


  Public Function BuildCheckbox(ByVal Name As String,
                                Optional ByVal Rebuilding As Boolean = False,
                                Optional label As String = "") As String
    Dim CheckboxObject As New clsJQuery.jqCheckBox(Name, label, Me.PageName, True, False)
    CheckboxObject.id = "o" & Name
    Select Case Name
      Case "CheckboxLogTimer"
        CheckboxObject.checked = Main.plugin.Settings.LogTimerElapsed
      Case "CheckboxDebugLogging"
        CheckboxObject.checked = Main.plugin.Settings.DebugLog
    End Select

    Dim html As String = String.Empty

    If (Rebuilding) Then
      html = CheckboxObject.Build()
      divToUpdate.Add(Name & "_div", html)
    Else
      html = "<div style='float: left;' " & " id='" & Name & "_div'>" & CheckboxObject.Build() & "</div>"
    End If

    Return html
  End Function

  Public Function BuildTimespan(ByVal Name As String,
                                  Optional ByVal Rebuilding As Boolean = False,
                                  Optional label As String = "") As String
    Dim TimespanObject As New clsJQuery.jqTimeSpanPicker(Name, label, Me.PageName, False)

    TimespanObject.id = "o" & Name
    TimespanObject.showDays = False
    Select Case Name
      Case "TimespanTimer"
        ' The stored milliseconds become whole seconds; CInt rounds halves to even, so 2500 ms
        ' gives 2 seconds, and 330000 ms shows as 00:05:30 with the days field hidden.
        TimespanObject.defaultTimeSpan = New TimeSpan(0, 0, CInt(Main.plugin.Settings.TimerInterval / 1000))
    End Select

    Dim html As String = String.Empty

    If (Rebuilding) Then
      html = TimespanObject.Build()
      divToUpdate.Add(Name & "_div", html)
    Else
      html = "<div style='float: left;' " & " id='" & Name & "_div'>" & TimespanObject.Build() & "</div>"
    End If

    Return html
  End Function

End Class

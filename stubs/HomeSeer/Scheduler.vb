' Stand-in for HomeSeer HS3's Scheduler assembly: the device record, the page builder and the jQuery
' controls, only with the members the plug-in calls. Controls render plain HTML; the script in
' clsPageBuilder.Script posts their values back to the page and applies the answer.
Imports HomeSeerAPI

Namespace Scheduler.Classes

    Public Class DeviceClass
        Private ReadOnly _ref As Integer
        Private _name, _interface, _location, _location2 As String
        Private _relationship As Enums.eRelationship
        Private ReadOnly _associated As New List(Of Integer)
        Private ReadOnly _type As New DeviceTypeInfo
        Private _ped As New clsPlugExtraData
        Friend Value As Double
        Friend Text As String = ""
        Friend LastChange As Date = Now

        Friend Sub New(ref As Integer, name As String)
            _ref = ref
            _name = name
        End Sub

        Public ReadOnly Property Ref(hs As IHSApplication) As Integer
            Get
                Return _ref
            End Get
        End Property
        Public Property Name(hs As IHSApplication) As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        Public Property [Interface](hs As IHSApplication) As String
            Get
                Return _interface
            End Get
            Set(value As String)
                _interface = value
            End Set
        End Property
        Public Property Location(hs As IHSApplication) As String
            Get
                Return _location
            End Get
            Set(value As String)
                _location = value
            End Set
        End Property
        Public Property Location2(hs As IHSApplication) As String
            Get
                Return _location2
            End Get
            Set(value As String)
                _location2 = value
            End Set
        End Property
        Public Property Relationship(hs As IHSApplication) As Enums.eRelationship
            Get
                Return _relationship
            End Get
            Set(value As Enums.eRelationship)
                _relationship = value
            End Set
        End Property
        Public Function AssociatedDevices(hs As IHSApplication) As Integer()
            SyncLock _associated
                Return _associated.ToArray()
            End SyncLock
        End Function
        Public Sub AssociatedDevice_Add(hs As IHSApplication, ref As Integer)
            SyncLock _associated
                If Not _associated.Contains(ref) Then _associated.Add(ref)
            End SyncLock
        End Sub
        Public Function DeviceType_Get(hs As IHSApplication) As DeviceTypeInfo
            Return _type
        End Function
        Public Function PlugExtraData_Get(hs As IHSApplication) As clsPlugExtraData
            Return _ped
        End Function
        Public WriteOnly Property PlugExtraData_Set(hs As IHSApplication) As clsPlugExtraData
            Set(value As clsPlugExtraData)
                _ped = value
            End Set
        End Property
    End Class

End Namespace

Namespace Scheduler

    ''' <summary>Keyed entries where a later Add replaces an earlier one.</summary>
    Public Class clsPageUpdates
        Inherits Dictionary(Of String, String)
        Public Shadows Sub Add(key As String, value As String)
            Me(key) = value
        End Sub
    End Class

    Public Class clsPageBuilder
        ''' <summary>Posts to the page's own address and carries out the JSON answer.</summary>
        Friend Const Script As String = "<script>
var hsTimer, hsTimerData = '', hsInterval = 3000;
function hsSend(d) { fetch(location.href, { method: 'POST', body: d }).then(r => r.json()).then(hsApply); }
function hsApply(j) {
  for (var k in j.divs) { var e = document.getElementById(k); if (e) e.innerHTML = j.divs[k]; }
  for (var c in j.commands) {
    if (c == 'newpage') location.href = j.commands[c];
    if (c == 'starttimer') { clearInterval(hsTimer); hsTimer = setInterval(function () { hsSend(hsTimerData); }, hsInterval); }
    if (c == 'stoptimer') clearInterval(hsTimer);
  }
}
function hsForm(id) {
  var d = 'id=' + encodeURIComponent(id);
  document.querySelectorAll('input[name],select[name]').forEach(function (e) {
    d += '&' + encodeURIComponent(e.name) + '=' + encodeURIComponent(e.type == 'checkbox' ? (e.checked ? 'checked' : 'unchecked') : e.value);
  });
  hsSend(d);
}
</script>"
        Private ReadOnly _body As New StringBuilder

        Public Property PageName As String
        Public Property RefreshIntervalMilliSeconds As Integer = 3000
        Public ReadOnly Property divToUpdate As New clsPageUpdates
        Public ReadOnly Property pageCommands As New clsPageUpdates

        Public Sub New(pageName As String)
            Me.PageName = pageName
        End Sub

        ''' <summary>Answers the queued div updates and page commands as JSON, and clears them.</summary>
        Public Overridable Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
            Dim answer = Json.JsonSerializer.Serialize(New With {.divs = divToUpdate, .commands = pageCommands})
            divToUpdate.Clear()
            pageCommands.Clear()
            Return answer
        End Function

        Public Sub reset()
            divToUpdate.Clear()
            pageCommands.Clear()
            _body.Clear()
        End Sub

        ''' <summary>Sets the data that the page timer posts every RefreshIntervalMilliSeconds.</summary>
        Public Function AddAjaxHandlerPost(data As String, pageName As String) As String
            Return "<script>hsTimerData = " & Json.JsonSerializer.Serialize(data) & "; hsInterval = " & RefreshIntervalMilliSeconds & ";</script>"
        End Function

        Public Sub AddBody(html As String)
            _body.Append(html)
        End Sub

        Public Function BuildPage() As String
            Return "<!DOCTYPE html><html><head><meta charset='utf-8'>" & Script & "</head><body>" & _body.ToString() & "</body></html>"
        End Function

        Public Shared Function DivStart(id As String, attributes As String) As String
            Return "<div id='" & id & "' " & attributes & ">"
        End Function

        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function
    End Class

    Public Class clsJQuery

        ''' <summary>
        ''' Every control here posts back to the address of the page it is shown on, and the
        ''' pageName argument of each constructor is dropped. HomeSeer's controls post to the page
        ''' they are given.
        ''' </summary>
        Public MustInherit Class jqControl
            Public Property id As String
            Protected ReadOnly Name As String
            Protected ReadOnly Label As String
            Public Property submitForm As Boolean

            Protected Sub New(name As String, label As String, submitForm As Boolean)
                Me.Name = name
                Me.Label = label
                Me.id = name
                Me.submitForm = submitForm
            End Sub

            ''' <summary>The script call that posts id=&lt;id&gt;&amp;&lt;postName, default the name&gt;=&lt;value&gt;.</summary>
            Protected Function PostScript(valueExpression As String, Optional postName As String = Nothing) As String
                Return HttpUtility.HtmlAttributeEncode("hsSend('id=" & Uri.EscapeDataString(id) & "&" & Uri.EscapeDataString(If(postName, Name)) & "=' + encodeURIComponent(" & valueExpression & "))")
            End Function

            Protected Function Attributes() As String
                Return " id='" & HttpUtility.HtmlAttributeEncode(id) & "' name='" & HttpUtility.HtmlAttributeEncode(Name) & "'"
            End Function

            Public MustOverride Function Build() As String
        End Class

        ''' <summary>Posts its text on change, unless it is a field of a form that a button submits.</summary>
        Public Class jqTextBox
            Inherits jqControl
            Public Property defaultText As String
            Private ReadOnly _size As Integer

            Public Sub New(name As String, type As String, defaultText As String, pageName As String, size As Integer, submitForm As Boolean)
                MyBase.New(name, "", submitForm)
                Me.defaultText = defaultText
                _size = size
            End Sub

            Public Overrides Function Build() As String
                Return "<input type='text'" & Attributes() & " size='" & _size & "' value='" & HttpUtility.HtmlAttributeEncode(defaultText) & "'" &
                    If(submitForm, "", " onchange=""" & PostScript("this.value") & """") & ">"
            End Function
        End Class

        ''' <summary>Posts id=&lt;id&gt;, or every input of the page when submitForm is set.</summary>
        Public Class jqButton
            Inherits jqControl
            Public Shadows Property label As String

            Public Sub New(name As String, label As String, pageName As String, submitForm As Boolean)
                MyBase.New(name, label, submitForm)
                Me.label = label
            End Sub

            Public Overrides Function Build() As String
                Dim click = If(submitForm, "hsForm('" & HttpUtility.JavaScriptStringEncode(id) & "')", "hsSend('id=" & Uri.EscapeDataString(id) & "')")
                Return "<button type='button' id='" & HttpUtility.HtmlAttributeEncode(id) & "' onclick=""" & HttpUtility.HtmlAttributeEncode(click) & """>" & HttpUtility.HtmlEncode(label) & "</button>"
            End Function
        End Class

        Public Class jqDropList
            Inherits jqControl
            Public Property autoPostBack As Boolean
            Private ReadOnly _items As New StringBuilder

            Public Sub New(name As String, pageName As String, submitForm As Boolean)
                MyBase.New(name, "", submitForm)
            End Sub

            Public Sub AddItem(text As String, value As String, selected As Boolean)
                _items.Append("<option value='" & HttpUtility.HtmlAttributeEncode(value) & "'" & If(selected, " selected", "") & ">" & HttpUtility.HtmlEncode(text) & "</option>")
            End Sub

            Public Overrides Function Build() As String
                Return "<select" & Attributes() & If(autoPostBack, " onchange=""" & PostScript("this.value") & """", "") & ">" & _items.ToString() & "</select>"
            End Function
        End Class

        ''' <summary>Posts "checked" or "unchecked".</summary>
        Public Class jqCheckBox
            Inherits jqControl
            Public Property checked As Boolean
            Private ReadOnly _autoPostBack As Boolean

            Public Sub New(name As String, label As String, pageName As String, autoPostBack As Boolean, submitForm As Boolean)
                MyBase.New(name, label, submitForm)
                _autoPostBack = autoPostBack
            End Sub

            Public Overrides Function Build() As String
                Return "<label><input type='checkbox'" & Attributes() & If(checked, " checked", "") &
                    If(_autoPostBack, " onchange=""" & PostScript("this.checked ? 'checked' : 'unchecked'") & """", "") & ">" & HttpUtility.HtmlEncode(Label) & "</label>"
            End Function
        End Class

        ''' <summary>A text box for hh:mm:ss (d.hh:mm:ss with showDays) that posts its value under its id.</summary>
        Public Class jqTimeSpanPicker
            Inherits jqControl
            Public Property showDays As Boolean = True
            Public Property defaultTimeSpan As TimeSpan

            Public Sub New(name As String, label As String, pageName As String, submitForm As Boolean)
                MyBase.New(name, label, submitForm)
            End Sub

            Public Overrides Function Build() As String
                Dim text = If(showDays, defaultTimeSpan.ToString("d\.hh\:mm\:ss"), defaultTimeSpan.ToString("hh\:mm\:ss"))
                Return HttpUtility.HtmlEncode(Label) & "<input type='text' id='" & HttpUtility.HtmlAttributeEncode(id) & "' name='" & HttpUtility.HtmlAttributeEncode(id) & "' size='10' value='" & text & "' onchange=""" & PostScript("this.value", id) & """>"
            End Function
        End Class

    End Class

End Namespace

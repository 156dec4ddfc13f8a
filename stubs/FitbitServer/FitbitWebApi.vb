' Stand-in for the Fitbit Web API, on localhost: OAuth 2 sign-in, code and refresh grants, and the
' profile, activity summary, floors and sleep of the accounts in an accounts file (any date asked
' gets the same day). An account's optional "scope" lists what its user grants; the default is all.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Web

Public Module FitbitWebApi

    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: FitbitServer <accounts.json> [port]")
            Return
        End If
        Dim port = If(args.Length > 1, CInt(args(1)), 8089)
        Start(args(0), port)
        Console.WriteLine("Fitbit Web API stand-in on http://localhost:" & port & "/ (Ctrl+C ends it)")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Serves the accounts of accountsFile on http://localhost:port/ until the listener is closed.</summary>
    Public Function Start(accountsFile As String, port As Integer) As HttpListener
        Dim server As New Server(JsonNode.Parse(File.ReadAllText(accountsFile)))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Do While listener.IsListening
                                         Try
                                             Dim context = listener.GetContext()
                                             Threading.Tasks.Task.Run(Sub() server.Answer(context))
                                         Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                                             Return
                                         End Try
                                     Loop
                                 End Sub)
        Return listener
    End Function

    Private Class Server
        Private ReadOnly _clientId As String
        Private ReadOnly _clientSecret As String
        Private ReadOnly _accounts As New Dictionary(Of String, JsonNode)
        ' Codes and refresh tokens are single use; each maps to its account's user id.
        Private ReadOnly _codes As New ConcurrentDictionary(Of String, String)
        Private ReadOnly _refreshTokens As New ConcurrentDictionary(Of String, String)
        Private ReadOnly _accessTokens As New ConcurrentDictionary(Of String, String)

        Public Sub New(config As JsonNode)
            _clientId = CStr(config("clientId"))
            _clientSecret = CStr(config("clientSecret"))
            For Each account In config("accounts").AsArray()
                _accounts.Add(CStr(account("userId")), account)
            Next
        End Sub

        Public Sub Answer(context As HttpListenerContext)
            Dim request = context.Request
            Dim status = 200
            Dim body As String
            Dim path = request.Url.AbsolutePath
            Try
                If path = "/oauth2/authorize" Then
                    body = Authorize(HttpUtility.ParseQueryString(request.Url.Query), context.Response, status)
                ElseIf path = "/oauth2/token" AndAlso request.HttpMethod = "POST" Then
                    body = IssueToken(request, status)
                Else
                    Dim userId As String = Nothing
                    Dim bearer = If(request.Headers("Authorization"), "")
                    If Not bearer.StartsWith("Bearer ") OrElse Not _accessTokens.TryGetValue(bearer.Substring(7), userId) Then
                        status = 401
                        body = ErrorJson("invalid_token", "Access token invalid or expired")
                    Else
                        body = Data(path, _accounts(userId), status)
                    End If
                End If
            Catch ex As Exception
                status = 500
                body = ErrorJson("system", ex.Message)
            End Try
            context.Response.StatusCode = status
            context.Response.ContentType = If(body.StartsWith("<"), "text/html; charset=utf-8", "application/json")
            Dim bytes = Encoding.UTF8.GetBytes(body)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End Sub

        ''' <summary>Lists the accounts to sign in as; with user= chosen, redirects to redirect_uri?code=….</summary>
        Private Function Authorize(query As Specialized.NameValueCollection, response As HttpListenerResponse, ByRef status As Integer) As String
            ' Only client_id and a non-empty redirect_uri are checked, and response_type and the
            ' requested scope are ignored. Fitbit, by contrast, requires the redirect to match the
            ' app's registered address and grants from the scopes asked for.
            If query("client_id") <> _clientId OrElse String.IsNullOrEmpty(query("redirect_uri")) Then
                status = 400
                Return "<p>Unknown client_id or no redirect_uri.</p>"
            End If
            Dim user = query("user")
            If user IsNot Nothing AndAlso _accounts.ContainsKey(user) Then
                Dim code = Guid.NewGuid().ToString("N")
                _codes(code) = user
                Dim target = query("redirect_uri") & If(query("redirect_uri").Contains("?"), "&", "?") & "code=" & code &
                    If(query("state") Is Nothing, "", "&state=" & Uri.EscapeDataString(query("state")))
                response.Redirect(target)
                status = 302
                Return ""
            End If
            Dim html As New StringBuilder("<!DOCTYPE html><html><body><h2>Sign in to Fitbit as:</h2><ul>")
            For Each account In _accounts.Values
                html.Append("<li><a href='/oauth2/authorize?" & HttpUtility.HtmlAttributeEncode(Regex.Replace(query.ToString(), "&?user=[^&]*", "") & "&user=" & Uri.EscapeDataString(CStr(account("userId")))) & "'>" &
                            HttpUtility.HtmlEncode(CStr(account("profile")("displayName"))) & "</a></li>")
            Next
            Return html.Append("</ul></body></html>").ToString()
        End Function

        Private Function IssueToken(request As HttpListenerRequest, ByRef status As Integer) As String
            Dim basic = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(_clientId & ":" & _clientSecret))
            If request.Headers("Authorization") <> basic Then
                status = 401
                Return ErrorJson("invalid_client", "Invalid authorization header")
            End If
            Dim form = HttpUtility.ParseQueryString(New StreamReader(request.InputStream).ReadToEnd())
            Dim userId As String = Nothing
            Select Case form("grant_type")
                Case "authorization_code"
                    ' Unlike Fitbit, the code is accepted whatever redirect_uri the form carries.
                    If Not _codes.TryRemove(If(form("code"), ""), userId) Then
                        status = 400
                        Return ErrorJson("invalid_grant", "Authorization code invalid: " & form("code"))
                    End If
                Case "refresh_token"
                    If Not _refreshTokens.TryRemove(If(form("refresh_token"), ""), userId) Then
                        status = 400
                        Return ErrorJson("invalid_grant", "Refresh token invalid: " & form("refresh_token"))
                    End If
                Case Else
                    status = 400
                    Return ErrorJson("unsupported_grant_type", "grant_type must be authorization_code or refresh_token")
            End Select
            Dim access = Guid.NewGuid().ToString("N")
            Dim refresh = Guid.NewGuid().ToString("N")
            ' Access tokens here are never removed, so they keep working past the 28800 seconds of
            ' expires_in, unlike Fitbit's, which expire.
            _accessTokens(access) = userId
            _refreshTokens(refresh) = userId
            Return New JsonObject From {
                {"access_token", access}, {"expires_in", 28800}, {"refresh_token", refresh},
                {"scope", Granted(_accounts(userId))},
                {"token_type", "Bearer"}, {"user_id", userId}}.ToJsonString()
        End Function

        Private Function Data(path As String, account As JsonNode, ByRef status As Integer) As String
            Dim floors = Regex.Match(path, "^/1/user/-/activities/floors/date/(\d{4}-\d\d-\d\d)/(\d{4}-\d\d-\d\d)\.json$")
            Dim scope = If(path.EndsWith("/profile.json"), "profile", If(path.Contains("/sleep/"), "sleep", "activity"))
            If Not Granted(account).Split(" "c).Contains(scope) Then
                status = 403
                Return ErrorJson("insufficient_scope", "This application does not have permission to access " & scope & " data")
            End If
            If path = "/1/user/-/profile.json" Then Return New JsonObject From {{"user", account("profile").DeepClone()}}.ToJsonString()
            If Regex.IsMatch(path, "^/1/user/-/activities/date/\d{4}-\d\d-\d\d\.json$") Then Return New JsonObject From {{"summary", account("summary").DeepClone()}}.ToJsonString()
            If Regex.IsMatch(path, "^/1/user/-/sleep/date/\d{4}-\d\d-\d\d\.json$") Then Return New JsonObject From {{"sleep", account("sleep").DeepClone()}}.ToJsonString()
            If floors.Success Then
                Dim days As New JsonArray
                Dim day = Date.Parse(floors.Groups(1).Value)
                Do While day <= Date.Parse(floors.Groups(2).Value)
                    days.Add(New JsonObject From {{"dateTime", day.ToString("yyyy-MM-dd")}, {"value", account("floors").ToString()}})
                    day = day.AddDays(1)
                Loop
                Return New JsonObject From {{"activities-floors", days}}.ToJsonString()
            End If
            status = 404
            Return ErrorJson("not_found", "No resource at " & path)
        End Function

        Private Shared Function Granted(account As JsonNode) As String
            Return If(CStr(account("scope")), "activity heartrate location nutrition profile settings sleep social weight")
        End Function

        Private Shared Function ErrorJson(type As String, message As String) As String
            Return New JsonObject From {{"errors", New JsonArray(New JsonObject From {{"errorType", type}, {"message", message}})}, {"success", False}}.ToJsonString()
        End Function
    End Class

End Module

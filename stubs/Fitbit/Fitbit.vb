' Stand-in for the Fitbit client library (Fitbit.Api.Portable): the members the plug-in calls, speaking
' the Fitbit Web API's OAuth 2 and JSON over HTTP to the address in FITBIT_API_URL
' (default http://localhost:8089/, where stubs/FitbitServer listens).
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports Fitbit.Api.Portable.OAuth2
Imports Fitbit.Models

Namespace Fitbit.Api.Portable

    Public Class FitbitAppCredentials
        Public Property ClientId As String
        Public Property ClientSecret As String
    End Class

    ''' <summary>
    ''' Only Floors exists here, while the library's enum lists many more resource types.
    ''' </summary>
    Public Enum TimeSeriesResourceType
        Floors
    End Enum

    Friend Module WebApi
        Private ReadOnly Http As New HttpClient
        Private ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        Friend Function Address(path As String) As String
            Dim root = If(Environment.GetEnvironmentVariable("FITBIT_API_URL"), "http://localhost:8089/")
            Return root.TrimEnd("/"c) & "/" & path
        End Function

        Private Async Function SendAsync(request As HttpRequestMessage) As Task(Of JsonElement)
            Using response = Await Http.SendAsync(request).ConfigureAwait(False)
                Dim body = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                If Not response.IsSuccessStatusCode Then
                    ' Failures surface as HttpRequestException carrying the status and body,
                    ' whereas the library throws its own FitbitRequestException.
                    Throw New HttpRequestException(CInt(response.StatusCode) & " " & response.ReasonPhrase & ": " & body, Nothing, response.StatusCode)
                End If
                Return JsonDocument.Parse(body).RootElement
            End Using
        End Function

        ''' <summary>The token endpoint, with the app's Basic credentials.</summary>
        Friend Async Function RequestTokenAsync(credentials As FitbitAppCredentials, form As Dictionary(Of String, String)) As Task(Of OAuth2AccessToken)
            Dim request As New HttpRequestMessage(HttpMethod.Post, Address("oauth2/token")) With {.Content = New FormUrlEncodedContent(form)}
            request.Headers.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(credentials.ClientId & ":" & credentials.ClientSecret)))
            Dim json = Await SendAsync(request).ConfigureAwait(False)
            Return New OAuth2AccessToken With {
                .Token = json.GetProperty("access_token").GetString(),
                .RefreshToken = json.GetProperty("refresh_token").GetString(),
                .TokenType = json.GetProperty("token_type").GetString(),
                .ExpiresIn = json.GetProperty("expires_in").GetInt32(),
                .UserId = json.GetProperty("user_id").GetString(),
                .UtcExpirationDate = Date.UtcNow.AddSeconds(json.GetProperty("expires_in").GetInt32())
            }
        End Function

        ''' <summary>GETs path with the bearer token and reads the JSON member named member (the whole answer for Nothing) as T.</summary>
        Friend Async Function GetAsync(Of T)(token As OAuth2AccessToken, path As String, member As String) As Task(Of T)
            Dim request As New HttpRequestMessage(HttpMethod.Get, Address(path))
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token.Token)
            Dim json = Await SendAsync(request).ConfigureAwait(False)
            Return If(member Is Nothing, json, json.GetProperty(member)).Deserialize(Of T)(JsonOptions)
        End Function
    End Module

    Public Class FitbitClient
        Private ReadOnly _credentials As FitbitAppCredentials
        Private _token As OAuth2AccessToken

        ''' <summary>
        ''' enableOAuth2TokenRefresh is ignored here, so an expired token is never refreshed on its
        ''' own; the library's client refreshes and retries when it is true.
        ''' </summary>
        Public Sub New(credentials As FitbitAppCredentials, accessToken As OAuth2AccessToken, enableOAuth2TokenRefresh As Boolean)
            _credentials = credentials
            _token = accessToken
        End Sub

        ''' <summary>Trades the refresh token for a new pair, which this client then uses.</summary>
        Public Async Function RefreshOAuth2TokenAsync() As Task(Of OAuth2AccessToken)
            _token = Await RequestTokenAsync(_credentials, New Dictionary(Of String, String) From {
                {"grant_type", "refresh_token"}, {"refresh_token", _token.RefreshToken}}).ConfigureAwait(False)
            Return _token
        End Function

        Public Function GetUserProfileAsync() As Task(Of UserProfile)
            Return GetAsync(Of UserProfile)(_token, "1/user/-/profile.json", "user")
        End Function

        Public Function GetDayActivitySummaryAsync(day As Date) As Task(Of ActivitySummary)
            Return GetAsync(Of ActivitySummary)(_token, "1/user/-/activities/date/" & day.ToString("yyyy-MM-dd") & ".json", "summary")
        End Function

        Public Async Function GetTimeSeriesAsync(type As TimeSeriesResourceType, startDate As Date, endDate As Date) As Task(Of TimeSeriesDataList)
            Dim resource = "activities/" & type.ToString().ToLowerInvariant()
            Dim path = "1/user/-/" & resource & "/date/" & startDate.ToString("yyyy-MM-dd") & "/" & endDate.ToString("yyyy-MM-dd") & ".json"
            Return New TimeSeriesDataList With {.DataList = Await GetAsync(Of List(Of TimeSeriesDataList.Data))(_token, path, resource.Replace("/", "-")).ConfigureAwait(False)}
        End Function

        Public Function GetSleepAsync(day As Date) As Task(Of SleepData)
            Return GetAsync(Of SleepData)(_token, "1/user/-/sleep/date/" & day.ToString("yyyy-MM-dd") & ".json", Nothing)
        End Function
    End Class

End Namespace

Namespace Fitbit.Api.Portable.OAuth2

    Public Class OAuth2AccessToken
        Public Property Token As String
        Public Property TokenType As String
        Public Property ExpiresIn As Integer
        Public Property RefreshToken As String
        Public Property UserId As String
        Public Property UtcExpirationDate As Date
    End Class

    Public Class OAuth2Helper
        Private ReadOnly _credentials As FitbitAppCredentials
        Private ReadOnly _redirectUri As String

        Public Sub New(credentials As FitbitAppCredentials, redirectUri As String)
            _credentials = credentials
            _redirectUri = redirectUri
        End Sub

        Public Function GenerateAuthUrl(scopes As String(), state As String) As String
            Return Address("oauth2/authorize") & "?response_type=code&client_id=" & Uri.EscapeDataString(_credentials.ClientId) &
                "&redirect_uri=" & Uri.EscapeDataString(_redirectUri) & "&scope=" & Uri.EscapeDataString(String.Join(" ", scopes)) &
                If(state Is Nothing, "", "&state=" & Uri.EscapeDataString(state))
        End Function

        Public Function ExchangeAuthCodeForAccessTokenAsync(code As String) As Task(Of OAuth2AccessToken)
            Return RequestTokenAsync(_credentials, New Dictionary(Of String, String) From {
                {"grant_type", "authorization_code"}, {"client_id", _credentials.ClientId}, {"redirect_uri", _redirectUri}, {"code", code}})
        End Function
    End Class

End Namespace

Namespace Fitbit.Models

    Public Class UserProfile
        Public Property DisplayName As String
        Public Property Weight As Double
        Public Property DistanceUnit As String
        Public Property WeightUnit As String
    End Class

    Public Class ActivitySummary
        Public Property Steps As Integer
        Public Property SedentaryMinutes As Integer
        Public Property LightlyActiveMinutes As Integer
        Public Property FairlyActiveMinutes As Integer
        Public Property VeryActiveMinutes As Integer
        Public Property CaloriesOut As Integer
        Public Property Distances As List(Of ActivityDistance)
        Public Property HeartRateZones As List(Of HeartRateZone)
        Public Property RestingHeartRate As Integer?
    End Class

    Public Class ActivityDistance
        Public Property Activity As String
        Public Property Distance As Double
    End Class

    Public Class HeartRateZone
        Public Property Minutes As Integer
    End Class

    Public Class TimeSeriesDataList
        Public Property DataList As List(Of Data)
        Public Class Data
            Public Property DateTime As Date
            Public Property Value As String
        End Class
    End Class

    Public Class SleepData
        Public Property Sleep As List(Of SleepLog)
    End Class

    Public Class SleepLog
        Public Property StartTime As Date
        Public Property TimeInBed As Integer
        Public Property MinutesAsleep As Integer
        Public Property MinutesToFallAsleep As Integer
        Public Property AwakeCount As Integer
        Public Property AwakeDuration As Integer
        Public Property RestlessCount As Integer
        Public Property RestlessDuration As Integer
    End Class

End Namespace

' Holds an OAuth2 access token as plain properties in a class marked Serializable, with conversion
' to and from the library's OAuth2AccessToken.
Imports Fitbit.Api.Portable.OAuth2

''' <summary>
''' Serializable copy of OAuth2AccessToken's six fields. Set and ToOAuth2AccessToken copy the same
''' fields in opposite directions, so a new field must be added to both.
''' </summary>
<Serializable()> Public Class Token
#Region "Properties"
    Public Property ExpiresIn As Integer
    Public Property RefreshToken As String
    Public Property Token As String
    Public Property TokenType As String
    Public Property UserId As String
    Public Property UtcExpirationDate As Date
#End Region
#Region "Methods"
    Public Overrides Function ToString() As String
        ' The refresh token shows only as "***" when present, and the access token is left out, so
        ' the text can go to the console.
        Return "(Expires in: " & Me.ExpiresIn & ", UserId: " & Me.UserId & ", RefreshToken: " & If(String.IsNullOrEmpty(Me.RefreshToken), "", "***") & ")"
    End Function
    ''' <summary>
    ''' oauth2Token must not be Nothing, because reading its first field would throw
    ''' NullReferenceException.
    ''' </summary>
    Public Sub [Set](ByVal oauth2Token As OAuth2AccessToken)
        Me.ExpiresIn = oauth2Token.ExpiresIn
        Me.RefreshToken = oauth2Token.RefreshToken
        Me.Token = oauth2Token.Token
        Me.TokenType = oauth2Token.TokenType
        Me.UserId = oauth2Token.UserId
        Me.UtcExpirationDate = oauth2Token.UtcExpirationDate
        ' Uses ToString, so the console line never contains the token strings.
        Console.WriteLine("Token set: " & Me.ToString)
    End Sub
    ''' <summary>
    ''' Each call returns a new instance, and later changes to it do not reach this object's
    ''' properties.
    ''' </summary>
    Public Function ToOAuth2AccessToken() As OAuth2AccessToken
        Return New OAuth2AccessToken With {
            .ExpiresIn = Me.ExpiresIn,
            .RefreshToken = Me.RefreshToken,
            .Token = Me.Token,
            .TokenType = Me.TokenType,
            .UserId = Me.UserId,
            .UtcExpirationDate = Me.UtcExpirationDate
            }
    End Function
#End Region
End Class

Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' Bearer access to a JSON web service: a token asked from the service's token address with a
''' user name and password (the OAuth 2 password grant), then the data read with that token.
''' </summary>
Public Class BearerAuthentication

    ''' <summary>
    ''' The token service's answer; only access_token is used.
    ''' </summary>
    Public Class TokenResponse
        Public access_token As String
        Public token_type As String
        Public expires_in As Double
    End Class

    Public Shared Function GetToken(ByVal AccessTokenURL As String, ByVal Username As String, ByVal Password As String) As TokenResponse
        Using Client As New WebClient
            Client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Dim Body As String = "grant_type=password&username=" & Uri.EscapeDataString(If(Username, "")) & "&password=" & Uri.EscapeDataString(If(Password, ""))
            Return JsonConvert.DeserializeObject(Of TokenResponse)(Client.UploadString(AccessTokenURL, "POST", Body))
        End Using
    End Function

    ''' <summary>
    ''' Reads the JSON at URL, sent with the token, into tables (ConvertJsonStringToDataSet).
    ''' </summary>
    Public Shared Function GetData(ByVal Token As String, ByVal URL As String) As DataSet
        Using Client As New WebClient
            Client.Headers(HttpRequestHeader.Authorization) = "Bearer " & Token
            Return ConvertJsonStringToDataSet(Client.DownloadString(URL))
        End Using
    End Function

End Class

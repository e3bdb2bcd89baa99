' Stand-in for nsoftware.IPWorksSSL.Oauth (the component is not served). Only the refresh-token
' grant that src/Support/GoogleCalendarToken.vb, GoogleEmailToken.vb and GoogleSMTPToken.vb use:
' an HTTP(S) POST to ServerTokenURL.
Imports System.Net
Imports Newtonsoft.Json.Linq

Namespace nsoftware.IPWorksSSL
    ''' <summary>Both spellings the callers use name the same profile.</summary>
    Public Enum OauthClientProfiles
        cfWebServer = 1
        cpWebServer = 1
    End Enum

    Public Class OauthErrorEventArgs
        Inherits EventArgs
        Public Property Description As String
    End Class

    Public Class Oauth
        Public Event OnError(sender As Object, e As OauthErrorEventArgs)

        ''' <summary>Accepted and ignored.</summary>
        Public Property RuntimeLicense As String = ""
        Public Property ClientProfile As OauthClientProfiles = OauthClientProfiles.cfWebServer
        Public Property ClientId As String = ""
        Public Property ClientSecret As String = ""
        ''' <summary>Kept only: the refresh grant does not use it.</summary>
        Public Property ServerAuthURL As String = ""
        Public Property ServerTokenURL As String = ""
        Public Property AuthorizationScope As String = ""
        ''' <summary>Sent with the grant; replaced when the reply brings a new one.</summary>
        Public Property RefreshToken As String = ""
        ''' <summary>The token endpoint's last reply (JSON), also when it reported an error.</summary>
        Public Property TransferredData As String = ""

        ''' <summary>
        ''' Trades RefreshToken for an access token and returns it (the bare token, as the callers
        ''' hand it to CalDAV as a Bearer token and to mail as the OAuth2 access token). On failure
        ''' OnError is raised and "" returned.
        ''' </summary>
        Public Function GetAuthorization() As String
            Dim body As String = "grant_type=refresh_token" &
                "&client_id=" & Uri.EscapeDataString(ClientId) &
                "&client_secret=" & Uri.EscapeDataString(ClientSecret) &
                "&refresh_token=" & Uri.EscapeDataString(RefreshToken)
            If AuthorizationScope.Length > 0 Then body &= "&scope=" & Uri.EscapeDataString(AuthorizationScope)
            TransferredData = ""
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(ServerTokenURL), HttpWebRequest)
                request.Method = "POST"
                request.ContentType = "application/x-www-form-urlencoded"
                request.Accept = "application/json"
                Dim data() As Byte = Encoding.UTF8.GetBytes(body)
                Using s As Stream = request.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
                Using response As WebResponse = request.GetResponse()
                    Using sr As New StreamReader(response.GetResponseStream())
                        TransferredData = sr.ReadToEnd()
                    End Using
                End Using
                Dim json As JObject = JObject.Parse(TransferredData)
                If json("refresh_token") IsNot Nothing Then RefreshToken = CStr(json("refresh_token"))
                If json("access_token") Is Nothing Then Throw New Exception("No access_token in the token reply.")
                Return CStr(json("access_token"))
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Using sr As New StreamReader(response.GetResponseStream())
                    TransferredData = sr.ReadToEnd()
                End Using
                RaiseEvent OnError(Me, New OauthErrorEventArgs With {.Description = "HTTP protocol error. " & CInt(response.StatusCode) & " " & response.StatusDescription & ". " & TransferredData})
            Catch ex As Exception
                RaiseEvent OnError(Me, New OauthErrorEventArgs With {.Description = ex.Message})
            End Try
            Return ""
        End Function
    End Class
End Namespace

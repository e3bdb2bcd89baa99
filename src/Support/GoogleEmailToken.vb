' Keeps a Google OAuth 2.0 token pair for the company's mail access, stored per company rather
' than per user. It follows the same cycle as the calendar token class: the constructor calls
' loadToken, loadToken calls getNewToken when the access token is missing or expired, and
' getNewToken refreshes through the IPWorks OAuth component before saveToken writes and reloads
' the tokens. The component is built lazily with the full mail scope, and credentials come from
' the settings object or the company's stored API settings. One error list, fed by caught
' exceptions and the component's OnError event, decides whether a refreshed token is saved.
Imports Newtonsoft.Json
Imports com.TheSilentGroup.Fluorine
Imports System.Management
Imports System.Web
Imports System.Web.Mail
Imports Google.GData.Calendar
Imports Google.GData.Client  'OAuth
Imports Google.GData.Extensions
Imports WelneLio.Framework
Imports WelneLio.Framework.Converters

Namespace Support

Public Class GoogleEmailToken
    Inherits RemoteObjectHandler

    'https://developers.google.com/gmail/oauth_overview#step_1_obtain_client_id_and_client_secret

    Private d As New DAL
    Private u As New Utilities
    ''' <summary>
    ''' Used both to look up client credentials and as the key of the stored token row.
    ''' </summary>
    Private mlCompanyKey As Long
    Private s As New DBSession
    Private oConfig As Config
    ''' <summary>
    ''' Filled when the oAuth property is first read; empty before that.
    ''' </summary>
    Public GOOGLE_CLIENT_ID As String = ""
    Public GOOGLE_CLIENT_SECRET As String = ""
    Public GOOGLE_REDIRECT_URI As String = "urn:ietf:wg:oauth:2.0:oob"


    Public Const nSoftware_RUNTIME_LICENSE As String = "YOUR_NSOFTWARE_RUNTIME_LICENSE"

    ''' <summary>
    ''' Never cleared, so one recorded failure blocks saving on every later refresh attempt by this
    ''' instance.
    ''' </summary>
    Private _errors As New ArrayList
    Private WithEvents _oAuth As nsoftware.IPWorksSSL.Oauth
    Private _authToken As String = ""
    Private _refreshToken As String = ""
    ''' <summary>
    ''' Stays Date.MinValue if the stored value is not a date, which loadToken then counts as
    ''' expired.
    ''' </summary>
    Private _authTokenExpires As Date
    Private _refreshTokenExpires As Date

    ''' <summary>
    ''' oConfig and the connection are set before loadToken, because a due refresh reaches the
    ''' credential lookup, which reads both.
    ''' </summary>
    Public Sub New(ByVal objSettings As Config, ByVal sConn As String, ByVal companyKey As Long)

        'oAuth2 Google and Google Email Framework (in OAuth Token workflow)
        '--------------------------------------------------------
        'Workflow: Application Functions - Users[ Edit Layer] Loads GoogleCredentials from referenced Company Key and New Token object.
        'Workflow: Mobile App[Get Token sBegins Start Request]
        'Workflow: Token Class[Load Google Config from company, authenticate google requests] 
        'As token class loads it brokers requests to the API, retreives tokens, and saves them in user preferences.
        'Workflow: Throughout Application... tokens, including shared mail services use individual user records.
        'Tokens are refreshed in workflow when calls to api are made.
        'Other agents or workflows use Token.GetNewToken() to refres the request.
        '--------------------------------------------------------

        oConfig = objSettings
        mlCompanyKey = companyKey
        ' Replaces the instance from the field initialiser, so every query uses the supplied
        ' connection string.
        d = New DAL(sConn)
        loadToken(companyKey)
    End Sub

    Public ReadOnly Property errors() As Array
        Get
            Return _errors.ToArray()
        End Get
    End Property

    Public ReadOnly Property hasErrors() As Boolean
        Get
            Return (_errors.Count > 0)
        End Get
    End Property

    Private Sub appendError(ByVal msg As String)
        _errors.Add(msg)
    End Sub

    ''' <summary>
    ''' With asHTML True, errors "A" and "B" join as "A&lt;br&gt;B"; otherwise they are separated by
    ''' CRLF.
    ''' </summary>
    Public Function errorList(Optional asHTML As Boolean = False) As String
        Return Join(_errors.ToArray, CType(IIf(asHTML, "<br>", vbCrLf), String))
    End Function

    Public ReadOnly Property oAuth() As nsoftware.IPWorksSSL.Oauth
        Get
            ' Built once per instance on first access, so the credentials read here are fixed for
            ' the object's lifetime.
            If _oAuth Is Nothing Then
                _oAuth = New nsoftware.IPWorksSSL.Oauth
                GetGoogleEmailOAuthAPICredentials(mlCompanyKey)
                With _oAuth
                    .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                    .ClientProfile = nsoftware.IPWorksSSL.OauthClientProfiles.cfWebServer
                    .ClientId = GOOGLE_CLIENT_ID
                    .ClientSecret = GOOGLE_CLIENT_SECRET
                    .ServerAuthURL = "https://accounts.google.com/o/oauth2/auth"
                    ' The token endpoint differs from the calendar class, but the flow around it
                    ' is the same.
                    .ServerTokenURL = "https://oauth2.googleapis.com/token"
                    .AuthorizationScope = "https://mail.google.com/"
                End With
            End If
            Return _oAuth
        End Get
    End Property

    Private Sub GetGoogleEmailOAuthAPICredentials(companyKey As Long)
        ' A configured client ID wins. The stored company settings are read only when it is empty.
        If oConfig.GoogleEmailOAuthClientID.Length > 0 Then
            GOOGLE_CLIENT_ID = oConfig.GoogleEmailOAuthClientID.ToString
            ' An empty configured secret leaves the field at "" on a new instance.
            If oConfig.GoogleEmailOAuthClientSecret.Length > 0 Then
                GOOGLE_CLIENT_SECRET = oConfig.GoogleEmailOAuthClientSecret.ToString
            End If
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim row = d.ExecuteDataRow("sptPreferenceGetGoogleAPISettings")
            If row IsNot Nothing Then

                ' A null or empty stored ID compares as not greater than "", so the fixed fallback
                ' values are used instead.
                If (u.OverrideNull(row("GoogleEmailOAuthClientID"), "") > "") Then
                    GOOGLE_CLIENT_ID = u.OverrideNull(row("GoogleEmailOAuthClientID"), "")
                    GOOGLE_CLIENT_SECRET = u.OverrideNull(row("GoogleEmailOAuthClientSecret"), "")

                Else
                    GOOGLE_CLIENT_ID = "YOUR_GOOGLE_EMAIL_CLIENT_ID"
                    GOOGLE_CLIENT_SECRET = "YOUR_GOOGLE_EMAIL_CLIENT_SECRET"
                End If
            Else

                ' A missing row gets the same fallback values as an empty stored ID.
                GOOGLE_CLIENT_ID = "YOUR_GOOGLE_EMAIL_CLIENT_ID"
                GOOGLE_CLIENT_SECRET = "YOUR_GOOGLE_EMAIL_CLIENT_SECRET"
            End If
        End If
    End Sub

    Public ReadOnly Property authToken
        Get
            Return _authToken
        End Get
    End Property

    Public ReadOnly Property refreshToken() As String
        Get
            Return _refreshToken
        End Get
    End Property

    Public ReadOnly Property authTokenExpires As Date
        Get
            Return _authTokenExpires
        End Get
    End Property
    Public ReadOnly Property refreshTokenExpires As Date
        Get
            Return _refreshTokenExpires
        End Get
    End Property

    ''' <summary>
    ''' Exposes the four token values as an ActionScript object for AMF remoting clients.
    ''' </summary>
    Public Function toASObject() As ASObject
        Dim o As New ASObject
        o("AuthToken") = _authToken
        o("AuthTokenExpires") = _authTokenExpires
        o("RefreshToken") = _refreshToken
        o("RefreshTokenExpires") = _refreshTokenExpires
        Return o
    End Function

    ''' <summary>
    ''' True whenever an access token is present, even one whose expiry has passed.
    ''' </summary>
    Public ReadOnly Property isAuthenticated As Boolean
        Get
            Return _authToken.Length > 0
        End Get
    End Property

    Private Function saveToken(ByVal authTokenExpireSeconds As Long) As Boolean
        ' Both tokens must be non-empty; otherwise nothing is stored and False is returned.
        If _authToken.Length > 0 And _refreshToken.Length > 0 Then
            d.RemoveParameters()
            d.AddParameter("@GoogleEntity", SqlDbType.VarChar, 10, "Email")
            d.AddParameter("@CompanyKey", SqlDbType.Int, mlCompanyKey)
            d.AddParameter("@GoogleAuthToken", SqlDbType.VarChar, 1000, authToken)
            ' Passed as seconds; the reload right after reads the stored expiry dates back into
            ' the fields.
            d.AddParameter("@GoogleAuthTokenExpireSeconds", authTokenExpireSeconds)
            d.AddParameter("@GoogleRefreshToken", SqlDbType.VarChar, 1000, refreshToken)
            d.ExecNonQuery("sptPreferenceUpdateGoogleAuth")
            ' fromRefresh True prevents loadToken from starting another refresh, which would
            ' otherwise repeat while the stored expiry still looked past.
            loadToken(mlCompanyKey, True)
            If _authToken.Length > 0 And _refreshToken.Length > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub loadToken(ByVal companyKey As Long, Optional fromRefresh As Boolean = False)
        'Begin Auth
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim r = d.ExecuteDataRow("sptPreferenceGetGoogleAuth")
        Dim serverDate As Date
        ' If no row comes back, serverDate stays Date.MinValue and the token fields keep their
        ' current values.
        If Not r Is Nothing Then
            _authToken = u.OverrideBlank(r("GoogleEmailAuthToken"))
            If Information.IsDate(r("GoogleEmailAuthTokenExpires")) Then
                _authTokenExpires = r("GoogleEmailAuthTokenExpires")
            End If
            _refreshToken = u.OverrideBlank(r("GoogleEmailRefreshToken"))
            If Information.IsDate(r("GoogleEmailRefreshTokenExpires")) Then
                _refreshTokenExpires = r("GoogleEmailRefreshTokenExpires")
            End If
            serverDate = r("ServerDate")
        End If
        ' Example: a refresh expiry of yesterday with serverDate today gives True, even if the
        ' access token itself has not yet expired.
        If _authToken.Length = 0 Or serverDate > _authTokenExpires _
            Or serverDate > _refreshTokenExpires _
            Then
            If _refreshToken.Length > 0 Then
                If Not fromRefresh Then
                    ' Skipped on reloads after a save, so a refresh cannot trigger itself.
                    getNewToken()
                End If
            End If
        End If
    End Sub

    Public Sub getNewToken()
        Dim tokenExpireSeconds As Long
        'Refresh Token and Expiration
        With oAuth
            Try
                ' Setting the refresh token first makes GetAuthorization perform a refresh
                ' exchange and return the new access token.
                .RefreshToken = _refreshToken
                _authToken = .GetAuthorization
                ' Taken from the component afterwards, since the response may include a new
                ' refresh token.
                _refreshToken = oAuth.RefreshToken
                Dim serializer As New WJsonSerializer
                ' The raw JSON response gives expires_in, the access token's lifetime in seconds.
                Dim json = serializer.DeserializeObject(.TransferredData)
                If Not json Is Nothing Then
                    tokenExpireSeconds = u.OverrideBlank(json("expires_in"), 0L, "")
                End If
            Catch ex As Exception
                appendError("Error refreshing token: " & ex.Message)
            End Try

        End With
        ' Counts every error this instance has recorded, not only those from the exchange above.
        If errors.Length = 0 Then
            saveToken(tokenExpireSeconds)
            'Load the new token.
            loadToken(mlCompanyKey, True)
        End If
    End Sub

    ''' <summary>
    ''' Component-reported errors feed the same list, so they also stop getNewToken from saving.
    ''' </summary>
    Private Sub _oAuth_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSL.OauthErrorEventArgs) Handles _oAuth.OnError
        appendError("Error:" & e.Description)
    End Sub

End Class
End Namespace

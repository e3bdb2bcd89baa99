' Keeps a Google Calendar OAuth 2.0 access token and refresh token for one user. The constructor
' calls loadToken, which reads the user's stored tokens and expiry dates and calls getNewToken
' when the access token is missing or past its expiry. getNewToken exchanges the refresh token
' through the lazily built IPWorks OAuth component, then saveToken writes the result back and
' reloads it. Client credentials are resolved once, when the component is first built. Errors from
' caught exceptions and from the component's OnError event go into one list, and that list decides
' whether a refreshed token is saved.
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

Public Class GoogleCalendarToken

    'https://developers.google.com/gmail/oauth_overview#step_1_obtain_client_id_and_client_secret

    Private d As New DAL(Common.gsConn)
    Private u As New Utilities
    ''' <summary>
    ''' The company key picks which stored API credentials are used, and the user key picks whose
    ''' token row is read and written.
    ''' </summary>
    Private mlCompanyKey As Long
    Private mlUserKey As Long
    Private oConfig As Config
    ''' <summary>
    ''' Stays empty until the oAuth property is first read, when
    ''' GetGoogleCalendarOAuthAPICredentials fills it.
    ''' </summary>
    Public GOOGLE_CLIENT_ID As String = ""
    Public GOOGLE_CLIENT_SECRET As String = ""
    Public GOOGLE_REDIRECT_URI As String = "urn:ietf:wg:oauth:2.0:oob"


    Public Const nSoftware_RUNTIME_LICENSE As String = "YOUR_NSOFTWARE_RUNTIME_LICENSE"

    ''' <summary>
    ''' Grows for the life of the instance and is never emptied, so after one failure every later
    ''' getNewToken call skips the save.
    ''' </summary>
    Private _errors As New ArrayList
    Private WithEvents _oAuth As nsoftware.IPWorksSSL.Oauth
    Private _authToken As String = ""
    Private _refreshToken As String = ""
    ''' <summary>
    ''' Keeps Date.MinValue when the stored value is not a date, so loadToken treats the token as
    ''' expired.
    ''' </summary>
    Private _authTokenExpires As Date
    Private _refreshTokenExpires As Date


    ''' <summary>
    ''' The order matters: oConfig, the connection and both keys are set before loadToken, because
    ''' loadToken may reach getNewToken and the credential lookup, which read them.
    ''' </summary>
    Public Sub New(ByVal objSettings As Config, ByVal sConn As String, ByVal companyKey As Long, ByVal userKey As Long)

        'oAuth2 Google and Google Email Framework (in OAuth Token workflow)
        '--------------------------------------------------------
        'Workflow: Application Functions - Users[ Edit Layer] Loads GoogleCredentials from referenced Company Key and New Token object.
        'Workflow: Mobile App[Get Token sBegins Start Request]
        'Workflow: Token Class[Load Google Config from company, authenticate google requests] 
        'As token class loads it brokers requests to the API, retreives tokens, and saves them in user preferences.
        'Workflow: Throughout Application... tokens, including shared mail services use individual user records.
        'Tokens are refreshed in workflow when calls to api are made.
        'Other agents or workflows use Token.GetNewToken() to refresh the request.
        '--------------------------------------------------------
        oConfig = objSettings
        ' Replaces the instance made by the field initialiser, so every later query uses the
        ' connection string passed in.
        d = New DAL(sConn)
        mlCompanyKey = companyKey
        mlUserKey = userKey

        loadToken()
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
    ''' Two errors "A" and "B" give "A&lt;br&gt;B" when asHTML is True, and "A" CRLF "B" otherwise.
    ''' </summary>
    Public Function errorList(Optional asHTML As Boolean = False) As String
        Return Join(_errors.ToArray, CType(IIf(asHTML, "<br>", vbCrLf), String))
    End Function

    Public ReadOnly Property oAuth() As nsoftware.IPWorksSSL.Oauth
        Get
            ' The component is built only on first access, so credentials are looked up once per
            ' instance and later changes to oConfig are not seen.
            If _oAuth Is Nothing Then
                _oAuth = New nsoftware.IPWorksSSL.Oauth
                ' Must run before the With block, because ClientId and ClientSecret are copied
                ' from the fields it sets.
                GetGoogleCalendarOAuthAPICredentials(mlCompanyKey)
                With _oAuth
                    .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                    .ClientProfile = nsoftware.IPWorksSSL.OauthClientProfiles.cfWebServer
                    .ClientId = GOOGLE_CLIENT_ID
                    .ClientSecret = GOOGLE_CLIENT_SECRET
                    .ServerAuthURL = "https://accounts.google.com/o/oauth2/auth"
                    .ServerTokenURL = "https://accounts.google.com/o/oauth2/token"
                    .AuthorizationScope = "https://www.googleapis.com/auth/calendar"
                End With
            End If
            Return _oAuth
        End Get
    End Property

    Private Sub GetGoogleCalendarOAuthAPICredentials(companyKey As Long)
        ' Client IDs from the settings object take precedence. The company's stored settings are
        ' consulted only when the configured ID is empty.
        If oConfig.GoogleCalendarOAuthClientID.Length > 0 Then
            GOOGLE_CLIENT_ID = oConfig.GoogleCalendarOAuthClientID.ToString
            ' An empty configured secret leaves GOOGLE_CLIENT_SECRET at its previous value, which
            ' is "" on a new instance.
            If oConfig.GoogleCalendarOAuthClientSecret.Length > 0 Then
                GOOGLE_CLIENT_SECRET = oConfig.GoogleCalendarOAuthClientSecret.ToString
            End If
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey)
            Dim row = d.ExecuteDataRow("sptPreferenceGetGoogleAPISettings")
            ' When d.Populated is False, both credential fields keep their earlier values.
            If d.Populated Then
                If u.OverrideNull(row("GoogleCalendarOAuthClientID")).Length > 0 Then
                    GOOGLE_CLIENT_ID = row("GoogleCalendarOAuthClientID")
                    GOOGLE_CLIENT_SECRET = row("GoogleCalendarOAuthClientSecret")
                Else
                    GOOGLE_CLIENT_ID = "YOUR_GOOGLE_CALENDAR_CLIENT_ID"
                    GOOGLE_CLIENT_SECRET = "YOUR_GOOGLE_CALENDAR_CLIENT_SECRET"
                End If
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
    ''' Packs the four token values into an ActionScript object for AMF remoting clients.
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
    ''' Only checks that an access token is present; expiry is not considered here.
    ''' </summary>
    Public ReadOnly Property isAuthenticated As Boolean
        Get
            Return _authToken.Length > 0
        End Get
    End Property


    Private Function saveToken(ByVal authTokenExpireSeconds As Long) As Boolean
        ' Nothing is written unless both tokens are non-empty, and in that case the function
        ' returns False.
        If _authToken.Length > 0 And _refreshToken.Length > 0 Then
            d.RemoveParameters()
            d.AddParameter("@GoogleEntity", SqlDbType.VarChar, 10, "Calendar")
            d.AddParameter("@UserKey", SqlDbType.Int, mlUserKey)
            d.AddParameter("@GoogleAuthToken", SqlDbType.VarChar, 1000, authToken)
            ' The lifetime is sent as a count of seconds, not a date. The loadToken call below
            ' reads back the expiry dates as stored.
            d.AddParameter("@GoogleAuthTokenExpireSeconds", authTokenExpireSeconds)
            d.AddParameter("@GoogleRefreshToken", SqlDbType.VarChar, 1000, refreshToken)
            d.ExecNonQuery("sptUserPreferenceUpdateGoogleAuth")
            ' fromRefresh True stops loadToken from calling getNewToken again. Without it, a
            ' stored expiry that still looked past would loop through getNewToken and saveToken
            ' without end.
            loadToken(True)
            If _authToken.Length > 0 And _refreshToken.Length > 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub loadToken(Optional fromRefresh As Boolean = False)
        'Begin Auth
        d.RemoveParameters()
        d.AddParameter("@UserKey", mlUserKey)
        Dim r = d.ExecuteDataRow("sptUserPreferenceGetGoogleAuth")
        Dim serverDate As Date
        ' With no row, the fields keep their values and serverDate stays Date.MinValue. An empty
        ' refresh token then means no refresh is attempted.
        If Not r Is Nothing Then
            _authToken = u.OverrideBlank(r("GoogleCalendarAuthToken"))
            If Information.IsDate(r("GooglecalendarAuthTokenExpires")) Then
                _authTokenExpires = r("GoogleCalendarAuthTokenExpires")
            End If
            _refreshToken = u.OverrideBlank(r("GoogleCalendarRefreshToken"))
            If Information.IsDate(r("GoogleCalendarRefreshTokenExpires")) Then
                _refreshTokenExpires = r("GoogleCalendarRefreshTokenExpires")
            End If
            serverDate = r("ServerDate")
        End If

        ' Example: serverDate 10:00 with the auth expiry at 09:55 gives True. A refresh then
        ' happens if a refresh token exists and this is not already a reload from a refresh.
        If _authToken.Length = 0 Or serverDate > _authTokenExpires _
            Or serverDate > _refreshTokenExpires _
            Then
            If _refreshToken.Length > 0 Then
                If Not fromRefresh Then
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
                ' With a refresh token set, GetAuthorization exchanges it for a new access token
                ' instead of starting a fresh consent.
                .RefreshToken = _refreshToken
                _authToken = .GetAuthorization
                ' Read back because the token response may carry a replacement refresh token.
                _refreshToken = oAuth.RefreshToken
                Dim serializer As New WJsonSerializer
                ' TransferredData holds the raw JSON token response. Its expires_in value is the
                ' lifetime in seconds, for example 3599.
                Dim json = serializer.DeserializeObject(.TransferredData)
                If Not json Is Nothing Then
                    ' A missing expires_in leaves 0, which is still passed to saveToken.
                    tokenExpireSeconds = u.OverrideBlank(json("expires_in"), 0L, "")
                End If
            Catch ex As Exception
                appendError("Error refreshing token: " & ex.Message)
            End Try
        End With
        ' Any error recorded earlier in this instance's life also blocks the save, not only one
        ' from this call.
        If Not hasErrors Then
            saveToken(tokenExpireSeconds)
            loadToken(True)
        End If
    End Sub


    ''' <summary>
    ''' Errors the component reports through its event go into the same list that getNewToken checks
    ''' before saving.
    ''' </summary>
    Private Sub _oAuth_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorksSSL.OauthErrorEventArgs) Handles _oAuth.OnError
        appendError("Error:" & e.Description)
    End Sub


End Class
End Namespace

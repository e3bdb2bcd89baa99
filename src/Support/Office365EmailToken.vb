' Keeps a company's Office 365 OAuth token pair for mail reading, using the POP and IMAP scopes.
' The company constructor loads the stored tokens through sptPreferenceGetOffice365Auth. If the
' access token is missing or either expiry has passed, and a refresh token exists, it asks the
' token endpoint for a new pair with a refresh_token grant. The new pair is stored under entity
' "Email" and then reloaded, so the expiry dates come from the database. Failures are collected in
' an error list rather than thrown. Only the company constructor creates d, so loading and saving
' need that constructor.
Imports WelneLio.Framework

Namespace Support
Public Class Office365EmailToken
    Private d As DAL
    Private u As New Utilities()
    Private mlCompanyKey As Long
    Private mlUserKey As Long
    Private oConfig As Config

    Private baseAuthURL As String 'https://login.microsoftonline.com/common
    Private subAuthURL As String '/oauth2/v2.0/authorize?
    Private subTokenURL As String '/oauth2/v2.0/token?
    Private tenantID As String
    Private clientID As String
    Private clientSecret As String

    Private jsonSer As Framework.Converters.WJsonSerializer

    ''' <summary>
    ''' Errors accumulate and are never cleared, so hasErrors stays true for the life of the object.
    ''' </summary>
    Private _errors As ArrayList
    Private _authToken As String
    Private _refreshToken As String
    Private _authTokenExpires As DateTime
    Private _refreshTokenExpires As DateTime

    Public Sub New()
        baseAuthURL = "https://login.microsoftonline.com/common"
        subAuthURL = "/oauth2/v2.0/authorize?"
        subTokenURL = "/oauth2/v2.0/token?"
        tenantID = "YOUR_TENANT_ID"
        clientID = "YOUR_EMAIL_CLIENT_ID"
        clientSecret = "YOUR_EMAIL_CLIENT_SECRET"

        jsonSer = New Framework.Converters.WJsonSerializer()

        _errors = New ArrayList()
        _authToken = ""
        _refreshToken = ""
    End Sub

    ''' <summary>
    ''' Loading runs inside the constructor, so creating the object may already make a network call
    ''' to refresh the tokens.
    ''' </summary>
    Public Sub New(ByVal companyKey As Long, ByVal sConn As String)
        baseAuthURL = "https://login.microsoftonline.com/common"
        subAuthURL = "/oauth2/v2.0/authorize?"
        subTokenURL = "/oauth2/v2.0/token?"
        tenantID = "YOUR_TENANT_ID"
        clientID = "YOUR_EMAIL_CLIENT_ID"
        clientSecret = "YOUR_EMAIL_CLIENT_SECRET"

        jsonSer = New Framework.Converters.WJsonSerializer()

        _errors = New ArrayList()
        _authToken = ""
        _refreshToken = ""

        mlCompanyKey = companyKey
        d = New DAL(sConn)
        loadToken()
    End Sub

#Region "Properties"

    ReadOnly Property authToken() As String
        Get
            Return _authToken
        End Get
    End Property
    ReadOnly Property refreshToken() As String
        Get
            Return _refreshToken
        End Get
    End Property
    ReadOnly Property authTokenExpires() As DateTime
        Get
            Return _authTokenExpires
        End Get
    End Property
    ReadOnly Property refreshTokenExpires() As DateTime
        Get
            Return _refreshTokenExpires
        End Get
    End Property


    ''' <summary>
    ''' Returns a copy of the error list taken when the property is read.
    ''' </summary>
    ReadOnly Property errors() As Array
        Get
            Return _errors.ToArray()
        End Get
    End Property
    ReadOnly Property hasErrors() As Boolean
        Get
            Return _errors.Count > 0
        End Get
    End Property

    Private Sub appendError(ByVal msg As String)
        _errors.Add(msg)
    End Sub
    ''' <summary>
    ''' Joins the errors with "&lt;br&gt;" when asHTML is true, otherwise with CRLF. With no errors
    ''' it returns an empty string.
    ''' </summary>
    Public Function errorList(Optional ByVal asHTML As Boolean = False) As String
        Return Join(_errors.ToArray(), IIf(asHTML, "<br>", vbCrLf))
    End Function


    ''' <summary>
    ''' Saves only when both tokens are non-empty. The procedure receives the lifetime in seconds,
    ''' not a date. The reload uses fromRefresh True so a still-stale reading cannot start another
    ''' refresh. The result is true only if both tokens are non-empty after the reload.
    ''' </summary>
    Private Function saveToken(ByVal authTokenExpireSeconds As Int64) As Boolean
        If _authToken.Length > 0 And _refreshToken.Length > 0 Then
            d.RemoveParameters()
            d.AddParameter("@Office365Entity", SqlDbType.VarChar, 20, "Email", 0, 0)
            d.AddParameter("@CompanyKey", SqlDbType.Int, mlCompanyKey)
            d.AddParameter("@Office365AuthToken", SqlDbType.VarChar, 5000, authToken, 0, 0)
            d.AddParameter("@Office365AuthTokenExpireSeconds", authTokenExpireSeconds, 0, 0)
            d.AddParameter("@Office365RefreshToken", SqlDbType.VarChar, 5000, refreshToken, 0, 0)
            d.ExecNonQuery("sptPreferenceUpdateOffice365Auth")

            loadToken(True)
            If _authToken.Length > 0 And _refreshToken.Length > 0 Then Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Expiry fields are overwritten only when the stored value is a valid date; otherwise the
    ''' previous values, initially DateTime.MinValue, are kept. Expiry is judged by the database's
    ''' ServerDate, not the local clock.
    ''' </summary>
    Private Sub loadToken(Optional ByVal fromRefresh As Boolean = False)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", mlCompanyKey, 0, 0)

        Dim drowPref As DataRow = d.ExecuteDataRow("sptPreferenceGetOffice365Auth")
        Dim todaysDate As DateTime
        If Not drowPref Is Nothing Then
            _authToken = u.OverrideBlank(drowPref.Item("Office365EmailAuthToken"))
            If IsDate(drowPref.Item("Office365EmailAuthTokenExpires")) Then _authTokenExpires = drowPref.Item("Office365EmailAuthTokenExpires")

            _refreshToken = u.OverrideBlank(drowPref.Item("Office365EmailRefreshToken"))
            If IsDate(drowPref.Item("Office365EmailRefreshTokenExpires")) Then _refreshTokenExpires = drowPref.Item("Office365EmailRefreshTokenExpires")

            todaysDate = drowPref.Item("ServerDate")
        End If

        ' For example, a ServerDate later than the auth token's expiry triggers a refresh even if
        ' the token text is present. Without a refresh token nothing can be requested.
        If _authToken.Length = 0 Or todaysDate > _authTokenExpires Or todaysDate > _refreshTokenExpires Then
            If _refreshToken.Length > 0 Then
                If Not fromRefresh Then getNewToken()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Public, so callers can force a refresh. The JSON response is expected to carry access_token,
    ''' refresh_token and expires_in.
    ''' </summary>
    Public Sub getNewToken()
        Try
            Dim requestURL As String = baseAuthURL & subTokenURL
            Dim requestData As String
            requestData = "client_id=" & clientID
            requestData = requestData & "&scope=openid%20profile%20offline_access%20email%20https%3A%2F%2Foutlook.office365.com%2FPOP.AccessAsUser.All%20https%3A%2F%2Foutlook.office365.com%2FIMAP.AccessAsUser.All"
            requestData = requestData & "&refresh_token=" & _refreshToken
            requestData = requestData & "&grant_type=refresh_token"
            requestData = requestData & "&client_secret=" & clientSecret

            Dim oHTTPResponse = HTTPService.Send(requestURL, requestData, Framework.HTTPService.HTTPMethod.HTTP_POST, "application/x-www-form-urlencoded", "", False, "", "", False, True, True, True)

            Dim jsonResponse As New com.TheSilentGroup.Fluorine.ASObject()
            jsonResponse = jsonSer.DeserializeObject(oHTTPResponse)

            _authToken = CType(jsonResponse.Item("access_token"), String)
            _refreshToken = CType(jsonResponse.Item("refresh_token"), String)
            ' A blank expires_in is passed as 0 seconds.
            If Not saveToken(u.OverrideBlank(jsonResponse.Item("expires_in"), 0L, "")) Then
                appendError("Unable to get new auth token (-200)")
            End If

        Catch ex As Exception
            appendError("Error refreshing token (-201): " & ex.Message)
        End Try
    End Sub

#End Region
End Class
End Namespace

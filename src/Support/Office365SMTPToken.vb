' Keeps a company's Office 365 OAuth token pair for sending mail, using the SMTP.Send scope,
' through the same stored procedures as the email-reading token but under entity "SMTP". Building
' the object with a company key and connection string loads the stored pair. If the access token
' is empty or either stored expiry is earlier than the database's ServerDate, it requests a new
' pair with the refresh token. The new pair is saved and then reloaded, so the expiry dates
' reflect what the procedure computed. Errors are kept in a list that callers read through errors,
' hasErrors or errorList.
Imports WelneLio.Framework

Namespace Support
Partial Public Class Office365SMTPToken
    Inherits RemoteObjectHandler

    Private s As New DBSession()
    Private d As DAL
    Private baseAuthURL As String 'https://login.microsoftonline.com/common
    Private subAuthURL As String '/oauth2/v2.0/authorize?
    Private subTokenURL As String '/oauth2/v2.0/token?
    Private tenantID As String
    Private clientID As String
    Private clientSecret As String

    Private jsonSer As Framework.Converters.WJsonSerializer

    Private _errors As ArrayList
    ''' <summary>
    ''' companyKey selects which company's stored tokens are read and written. It is set only by the
    ''' second constructor.
    ''' </summary>
    Private companyKey As Long
    Private _authToken As String
    Private _refreshToken As String
    Private _authTokenExpires As DateTime
    Private _refreshTokenExpires As DateTime

    Public Sub New()
        baseAuthURL = "https://login.microsoftonline.com/common"
        subAuthURL = "/oauth2/v2.0/authorize?"
        subTokenURL = "/oauth2/v2.0/token?"
        tenantID = "YOUR_TENANT_ID"
        clientID = "YOUR_SMTP_CLIENT_ID"
        clientSecret = "YOUR_SMTP_CLIENT_SECRET"

        jsonSer = New Framework.Converters.WJsonSerializer()

        _errors = New ArrayList()
        _authToken = ""
        _refreshToken = ""
    End Sub

    ''' <summary>
    ''' Loading, and possibly a token refresh over the network, happens during construction.
    ''' </summary>
    Public Sub New(ByVal companyKey As Long, ByVal sConn As String)
        baseAuthURL = "https://login.microsoftonline.com/common"
        subAuthURL = "/oauth2/v2.0/authorize?"
        subTokenURL = "/oauth2/v2.0/token?"
        tenantID = "YOUR_TENANT_ID"
        clientID = "YOUR_SMTP_CLIENT_ID"
        clientSecret = "YOUR_SMTP_CLIENT_SECRET"

        jsonSer = New Framework.Converters.WJsonSerializer()

        _errors = New ArrayList()
        _authToken = ""
        _refreshToken = ""

        Me.companyKey = companyKey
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
    ''' Gives callers a copy of the error list as it stood when read.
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
    ''' Uses "&lt;br&gt;" as separator when asHTML is true and CRLF otherwise.
    ''' </summary>
    Public Function errorList(Optional ByVal asHTML As Boolean = False) As String
        Return Join(_errors.ToArray(), IIf(asHTML, "<br>", vbCrLf))
    End Function

    ''' <summary>
    ''' Does nothing and returns false unless both tokens are non-empty. The reload with fromRefresh
    ''' True keeps loadToken from calling getNewToken again. Success is judged by what the database
    ''' returns, not by what was sent.
    ''' </summary>
    Private Function saveToken(ByVal authTokenExpireSeconds As Int64) As Boolean
        If _authToken.Length > 0 And _refreshToken.Length > 0 Then
            d.RemoveParameters()
            d.AddParameter("@Office365Entity", SqlDbType.VarChar, 20, "SMTP", 0, 0)
            d.AddParameter("@CompanyKey", SqlDbType.Int, companyKey)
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
    ''' The SMTP columns are read. A stored expiry that is not a valid date leaves the previous
    ''' value in place, which is DateTime.MinValue on a new object.
    ''' </summary>
    Private Sub loadToken(Optional ByVal fromRefresh As Boolean = False)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey, 0, 0)

        Dim drowPref As DataRow = d.ExecuteDataRow("sptPreferenceGetOffice365Auth")
        Dim todaysDate As DateTime
        If Not drowPref Is Nothing Then
            _authToken = u.OverrideBlank(drowPref.Item("Office365SMTPAuthToken"))
            If IsDate(drowPref.Item("Office365SMTPAuthTokenExpires")) Then _authTokenExpires = drowPref.Item("Office365SMTPAuthTokenExpires")

            _refreshToken = u.OverrideBlank(drowPref.Item("Office365SMTPRefreshToken"))
            If IsDate(drowPref.Item("Office365SMTPRefreshTokenExpires")) Then _refreshTokenExpires = drowPref.Item("Office365SMTPRefreshTokenExpires")

            todaysDate = drowPref.Item("ServerDate")
        End If

        ' Any one of the three conditions triggers a refresh, as long as a refresh token is
        ' available. For example, a refresh-token expiry in the past also triggers it.
        If _authToken.Length = 0 Or todaysDate > _authTokenExpires Or todaysDate > _refreshTokenExpires Then
            If _refreshToken.Length > 0 Then
                If Not fromRefresh Then getNewToken()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Posts a form-encoded refresh_token grant. The reply's access_token and refresh_token replace
    ''' the in-memory values before saveToken persists them.
    ''' </summary>
    Public Sub getNewToken()
        Try
            Dim requestURL As String = baseAuthURL & subTokenURL
            Dim requestData As String
            requestData = "client_id=" & clientID
            requestData = requestData & "&scope=openid%20profile%20offline_access%20email%20https%3A%2F%2Foutlook.office.com%2FSMTP.Send"
            requestData = requestData & "&refresh_token=" & _refreshToken
            requestData = requestData & "&grant_type=refresh_token"
            requestData = requestData & "&client_secret=" & clientSecret

            Dim oHTTPResponse = HTTPService.Send(requestURL, requestData, Framework.HTTPService.HTTPMethod.HTTP_POST, "application/x-www-form-urlencoded", "", False, "", "", False, True, True, True)

            Dim jsonResponse As New com.TheSilentGroup.Fluorine.ASObject()
            jsonResponse = jsonSer.DeserializeObject(oHTTPResponse)

            _authToken = CType(jsonResponse.Item("access_token"), String)
            _refreshToken = CType(jsonResponse.Item("refresh_token"), String)
            ' If expires_in is blank, 0 is passed as the lifetime.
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

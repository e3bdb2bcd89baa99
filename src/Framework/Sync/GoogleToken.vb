' Keeps one user's Google OAuth access token and refresh token in step with the database. The
' constructor loads the stored tokens through loadToken. If the access token is empty or the
' database server's clock has passed either expiry, loadToken calls getNewToken, provided a
' refresh token exists. getNewToken exchanges the refresh token for a new access token, saves it
' with saveToken, and then reloads with fromRefresh set so that reload cannot start another
' refresh. toASObject hands the current tokens and expiries back as one ASObject.
Imports nsoftware.IPWorksSSL
Imports nsoftware.IPWorksSSH
Imports nsoftware.InEBank
Imports WelneLio.Support.Common
Imports WelneLio.Support
Imports WelneLio.Framework.Converters
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports com.TheSilentGroup.Fluorine

Namespace Framework.Sync
Public Class GoogleToken
    ''' <summary>
    ''' One DAL instance serves every query, so each call clears its parameters before adding new
    ''' ones.
    ''' </summary>
    Dim d As New DAL
    Dim u As New Utilities
    Dim userKey As Long
    Public Const nSoftware_RUNTIME_LICENSE As String = "YOUR_NSOFTWARE_RUNTIME_LICENSE"
    Dim _authToken As String = ""
    Dim _refreshToken As String = ""
    Dim _authTokenExpires As Date
    Dim _refreshTokenExpires As Date
    Public Sub New(ByVal userKey As Long)
        Me.userKey = userKey
        d.SetConnection(gsConn)
        loadToken()
    End Sub
    ReadOnly Property authToken
        Get
#Disable Warning BC42016 ' Conversion from 'String' to 'Object' is implied.
            Return _authToken
#Enable Warning BC42016 ' Conversion from 'String' to 'Object' is implied.
        End Get
    End Property
    ReadOnly Property refreshToken As String
        Get
            Return _refreshToken
        End Get
    End Property
    ReadOnly Property authTokenExpires As Date
        Get
            Return _authTokenExpires
        End Get
    End Property
    ReadOnly Property refreshTokenExpires As Date
        Get
            Return _refreshTokenExpires
        End Get
    End Property
    Public Function toASObject() As ASObject
        Dim ret As New ASObject
        ret("AuthToken") = _authToken
        ret("AuthTokenExpires") = _authTokenExpires
        ret("RefreshToken") = _refreshToken
        ret("RefreshTokenExpires") = _refreshTokenExpires
        Return ret
    End Function
    ReadOnly Property isAuthenticated As Boolean
        Get
            Return _authToken.Length > 0
        End Get
    End Property
    ''' <summary>
    ''' Writes only when both tokens are non-empty, then reloads from the database and reports
    ''' success only if the reloaded row still holds both tokens.
    ''' </summary>
    Private Function saveToken(ByVal authTokenExpireSeconds As Long) As Boolean
        Dim ret As Boolean = (_authToken.Length > 0 And _refreshToken.Length > 0)
        If ret Then
            d.RemoveParameters()
            d.AddParameter("@UserKey", SqlDbType.Int, userKey)
            d.AddParameter("@GoogleAuthToken", SqlDbType.VarChar, 1000, authToken)
            d.AddParameter("@GoogleAuthTokenExpireSeconds", authTokenExpireSeconds)
            d.AddParameter("@GoogleRefreshToken", SqlDbType.VarChar, 1000, refreshToken)
            d.ExecNonQuery("sptUserUpdateGoogleAuth")
            loadToken()
            ret = (_authToken.Length > 0 And _refreshToken.Length > 0)
            If ret Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' getNewToken passes True here so the reload after a refresh does not trigger another refresh.
    ''' </summary>
    Private Sub loadToken(Optional ByVal fromRefresh As Boolean = False)
        d.RemoveParameters()
        d.AddParameter("@UserKey", userKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptUserGetGoogleAuth")
        Dim serverDateTime As Date
        If dr IsNot Nothing Then
            _authToken = u.OverrideBlank(dr("GoogleAuthToken"))
            ' An expiry is replaced only when the column holds a date; otherwise the previous
            ' value, initially Date.MinValue, is kept.
            If IsDate(dr("GoogleAuthTokenExpires")) Then _authTokenExpires = dr("GoogleAuthTokenExpires")
            _refreshToken = u.OverrideBlank(dr("GoogleRefreshToken"))
            If IsDate(dr("GoogleRefreshTokenExpires")) Then _refreshTokenExpires = dr("GoogleRefreshTokenExpires")
            ' Expiry is judged against the database server's time, not the local clock.
            serverDateTime = dr("ServerDate")
        End If
        ' For example, with ServerDate 10:05 and the access token expiring at 10:00, a refresh
        ' runs if a refresh token is stored.
        If _authToken.Length = 0 Or serverDateTime > _authTokenExpires Or serverDateTime > _refreshTokenExpires Then
            If _refreshToken.Length > 0 Then
                If Not fromRefresh Then
                    getNewToken()
                End If
            End If
        End If
    End Sub
    Public Sub getNewToken()

        Dim oauth1 As New Oauth

        Dim authTokenExpireSeconds As Long

        With oauth1
            .RuntimeLicense = nSoftware_RUNTIME_LICENSE
            .ClientProfile = OauthClientProfiles.cfWebServer
            .ClientId = "YOUR_GOOGLE_CLIENT_ID"
            .ClientSecret = "YOUR_GOOGLE_CLIENT_SECRET"
            .ServerAuthURL = "https://accounts.google.com/o/oauth2/auth"
            .ServerTokenURL = "https://accounts.google.com/o/oauth2/token"
            .AuthorizationScope = "https://www.googleapis.com/auth/calendar"

            .RefreshToken = _refreshToken
            ' With RefreshToken set, GetAuthorization asks the token URL for a fresh access token
            ' using the refresh token.
            _authToken = .GetAuthorization

            ' Reads the refresh token back from the component, since the token response may carry
            ' a different one.
            _refreshToken = oauth1.RefreshToken

            Dim jss As New WJsonSerializer

            ' TransferredData is the token endpoint's JSON reply; expires_in gives the access
            ' token's lifetime in seconds, such as 3600 for one hour.
            Dim ret As ASObject = jss.DeserializeObject(.TransferredData)
            If ret IsNot Nothing Then
                authTokenExpireSeconds = u.OverrideBlank(ret("expires_in"), 0, "")
            End If

        End With

        saveToken(authTokenExpireSeconds)
        loadToken(True)

    End Sub
End Class
End Namespace

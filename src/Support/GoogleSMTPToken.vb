' Keeps a company's Google OAuth access and refresh tokens for SMTP mail, reading them from the
' preferences database and renewing them through an OAuth component when they have lapsed. The
' constructor loads the stored tokens at once. If the access token is empty or either stored
' expiry is earlier than the database server's date, and a refresh token exists, getNewToken asks
' Google for a new access token. A successful refresh is written back by saveToken and re-read by
' loadToken with fromRefresh set, which stops another refresh round. Failures are collected in an
' error list instead of being thrown.
Imports Google.GData.Client
Imports nsoftware.InEBank
Imports System.Web

Imports System.Data.SqlClient
Namespace Support
    Public Class GoogleSMTPToken
        Inherits RemoteObjectHandler

        ''' <summary>
        ''' The constructor replaces this with a DAL built from the given connection string before
        ''' any query runs.
        ''' </summary>
        Dim d As DAL = New DAL
        Dim u As New Utilities
        ''' <summary>
        ''' Set by the constructor and used by saveToken and by the reload after a refresh.
        ''' </summary>
        Dim mlCompanyKey As Long
        Private s As New Framework.DBSession
        Private oConfig As Config

        ''' <summary>
        ''' Filled by GetGoogleSMTPOAuthAPICredentials the first time oAuth is read, so these stay
        ''' at their initial values until then.
        ''' </summary>
        Public GOOGLE_CLIENT_ID As String = ""
        Public GOOGLE_CLIENT_SECRET As String = ""
        Public GOOGLE_REDIRECT_URI As String = "urn:ietf:wg:oauth:2.0:oob"
        Public Const nSoftware_RUNTIME_LICENSE As String = "YOUR_NSOFTWARE_RUNTIME_LICENSE"
        ''' <summary>
        ''' Nothing in this class clears the list, so once any error is recorded hasErrors stays
        ''' True and every later getNewToken call on this instance skips saving.
        ''' </summary>
        Private _errors As New ArrayList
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

        Public Function errorList(Optional ByVal asHTML As Boolean = False) As String
            ' An empty list gives an empty string.
            Return Join(_errors.ToArray, IIf(asHTML, "<br>", vbNewLine))
        End Function

        ''' <summary>
        ''' Declared WithEvents so _oAuth_OnError receives the component's error events.
        ''' </summary>
        WithEvents _oAuth As nsoftware.IPWorksSSL.Oauth
        Public ReadOnly Property oAuth() As nsoftware.IPWorksSSL.Oauth
            Get
                ' The component is built once, on first access, and its credentials are resolved
                ' only at that moment.
                If _oAuth Is Nothing Then
                    _oAuth = New nsoftware.IPWorksSSL.Oauth

                    Call GetGoogleSMTPOAuthAPICredentials(Me.mlCompanyKey)

                    With _oAuth
                        .RuntimeLicense = nSoftware_RUNTIME_LICENSE
                        .ClientProfile = nsoftware.IPWorksSSL.OauthClientProfiles.cpWebServer
                        .ClientId = GOOGLE_CLIENT_ID
                        .ClientSecret = GOOGLE_CLIENT_SECRET
                        .ServerAuthURL = "https://accounts.google.com/o/oauth2/auth"
                        .ServerTokenURL = "https://oauth2.googleapis.com/token"
                        .AuthorizationScope = "https://mail.google.com/"
                    End With

                End If
                Return _oAuth
            End Get
        End Property

        ''' <summary>
        ''' Chooses the client ID and secret in this order: a non-empty override ID from Config;
        ''' otherwise the company row's own ID, if non-empty; otherwise the built-in pair, which is
        ''' also used when the procedure returns no row.
        ''' </summary>
        Private Sub GetGoogleSMTPOAuthAPICredentials(ByVal companyKey As Long)

            'This is a hack set by management to override all client IDs so the clients don't have to do it for each company.
            If u.OverrideBlank(oConfig.GoogleSMTPOAuthClientID, "").Length > 0 Then
                GOOGLE_CLIENT_ID = oConfig.GoogleSMTPOAuthClientID.ToString
                ' With an override ID but an empty override secret, the secret keeps its previous
                ' value, which on first use is its empty initial value.
                If oConfig.GoogleSMTPOAuthClientSecret.Length > 0 Then
                    GOOGLE_CLIENT_SECRET = oConfig.GoogleSMTPOAuthClientSecret.ToString
                End If
            Else
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", companyKey, 0S, 0S)
                Dim rRow As DataRow = d.ExecuteDataRow("sptPreferenceGetGoogleAPISettings")
                If Not rRow Is Nothing Then
                    'Now, check if the company has provided thier own client IDs for google.
                    If u.OverrideNull(rRow("GoogleSMTPOAuthClientID"), "") > "" Then
                        GOOGLE_CLIENT_ID = u.OverrideNull(rRow("GoogleSMTPOAuthClientID"), "")
                        GOOGLE_CLIENT_SECRET = u.OverrideNull(rRow("GoogleSMTPOAuthClientSecret"), "")

                    Else
                        'Use the default client IDs shared by all companies.  This is always enabled if the company/company admin has not specified OAuth client Ids for google.
                        GOOGLE_CLIENT_ID = "YOUR_GOOGLE_CLIENT_ID"
                        GOOGLE_CLIENT_SECRET = "YOUR_GOOGLE_CLIENT_SECRET"
                    End If
                Else
                    'Use the default OAUTH keys for login, as a backup if something goes wrong with the attempt to retrieve the client settings from the preferences table.
                    'This is always enabled if the company/company admin has not specified OAuth client Ids for google.
                    GOOGLE_CLIENT_ID = "YOUR_GOOGLE_CLIENT_ID"
                    GOOGLE_CLIENT_SECRET = "YOUR_GOOGLE_CLIENT_SECRET"
                End If
            End If

        End Sub


        ''' <summary>
        ''' d must point at the given connection before loadToken runs, and loading can start a
        ''' network refresh during construction.
        ''' </summary>
        Public Sub New(ByVal objSettings As Config, ByVal sConn As String, ByVal companyKey As Long)
            Me.oConfig = objSettings
            Me.mlCompanyKey = companyKey
            d = New DAL(sConn)
            Call loadToken(companyKey, False)
        End Sub

        Private _authToken As String = ""
        ''' <summary>
        ''' No type is declared, so this returns the string as Object.
        ''' </summary>
        ReadOnly Property authToken()
            Get
                Return _authToken
            End Get
        End Property
        Private _refreshToken As String = ""
        ReadOnly Property refreshToken() As String
            Get
                Return _refreshToken
            End Get
        End Property


        Private _authTokenExpires As Date
        ReadOnly Property authTokenExpires() As Date
            Get
                Return _authTokenExpires
            End Get
        End Property

        Private _refreshTokenExpires As Date
        ReadOnly Property refreshTokenExpires() As Date
            Get
                Return _refreshTokenExpires
            End Get
        End Property

        ''' <summary>
        ''' Packs the four current token values into one object for a remoting caller; expiry fields
        ''' that were never loaded hold the default Date.
        ''' </summary>
        Function toASObject() As com.TheSilentGroup.Fluorine.ASObject
            Dim detail As New com.TheSilentGroup.Fluorine.ASObject
            detail("AuthToken") = _authToken
            detail("AuthTokenExpires") = _authTokenExpires
            detail("RefreshToken") = _refreshToken
            detail("RefreshTokenExpires") = _refreshTokenExpires
            Return detail
        End Function


        ''' <summary>
        ''' Checks only that an access token is present, not whether it has expired.
        ''' </summary>
        Public ReadOnly Property isAuthenticated() As Boolean
            Get
                Return (Me._authToken.Length > 0)
            End Get
        End Property

        ''' <summary>
        ''' Writes only when both tokens are non-empty, passing the lifetime in seconds. It then
        ''' reloads with fromRefresh True so the stored values and expiry dates become current, and
        ''' returns True only if both tokens are still present after that reload.
        ''' </summary>
        Private Function saveToken(ByVal authTokenExpireSeconds As Long) As Boolean
            If _authToken.Length > 0 And _refreshToken.Length > 0 Then
                d.RemoveParameters()
                ' Marks the stored tokens as belonging to the SMTP entity.
                d.AddParameter("@GoogleEntity", SqlDbType.VarChar, 10, "SMTP", 0S, 0S)
                d.AddParameter("@CompanyKey", SqlDbType.Int, mlCompanyKey)
                d.AddParameter("@GoogleAuthToken", SqlDbType.VarChar, 1000, Me.authToken, 0S, 0S)
                d.AddParameter("@GoogleAuthTokenExpireSeconds", authTokenExpireSeconds, 0S, 0S)
                d.AddParameter("@GoogleRefreshToken", SqlDbType.VarChar, 1000, Me.refreshToken, 0S, 0S)
                d.ExecNonQuery("sptPreferenceUpdateGoogleAuth")
                Call loadToken(mlCompanyKey, True)
                If Me._authToken.Length > 0 And Me._refreshToken.Length > 0 Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Expiry columns that are not valid dates leave the matching field unchanged, which is the
        ''' default Date on the first load.
        ''' </summary>
        Private Sub loadToken(ByVal companyKey As Long, Optional ByVal fromRefresh As Boolean = False)

            Dim serverDate As Date
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", companyKey, 0S, 0S)
            Dim rRow As DataRow = d.ExecuteDataRow("sptPreferenceGetGoogleAuth")
            If Not rRow Is Nothing Then
                _authToken = u.OverrideBlank(rRow("GoogleSMTPAuthToken"))
                If IsDate(rRow("GoogleSMTPAuthTokenExpires")) Then
                    _authTokenExpires = rRow("GoogleSMTPAuthTokenExpires")
                End If

                _refreshToken = u.OverrideBlank(rRow("GoogleSMTPRefreshToken"))
                If IsDate(rRow("GoogleSMTPRefreshTokenExpires")) Then
                    _refreshTokenExpires = rRow("GoogleSMTPRefreshTokenExpires")
                End If

                ' The expiry checks below use the database server's clock rather than the web
                ' server's.
                serverDate = rRow("ServerDate")
            End If


            ' Example: with an access expiry of 10:00 and a server date of 10:05, a refresh is
            ' attempted. An expiry never loaded stays at the default Date, which is earlier than
            ' any real server date, so it also forces a refresh when a refresh token exists.
            If Me._authToken.Length = 0 Or serverDate > _authTokenExpires Or serverDate > _refreshTokenExpires Then
                'token expired..try to refresh
                If Me._refreshToken.Length > 0 Then
                    'This will refresh the auth and refresh tokens if they have expired, or if the access token has expired.
                    If Not fromRefresh Then
                        ' getNewToken and saveToken both call back into loadToken with fromRefresh
                        ' True, so skipping here prevents an endless refresh loop.
                        Call getNewToken()
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Sends the stored refresh token to Google through GetAuthorization. It reads back the
        ''' refresh token the component now holds, which may be a new one, and takes the lifetime
        ''' from expires_in in the raw JSON response.
        ''' </summary>
        Public Sub getNewToken()
            Dim expires As Long
            With oAuth
                Try
                    .RefreshToken = _refreshToken
                    _authToken = .GetAuthorization()
                    _refreshToken = oAuth.RefreshToken
                    Dim oJson As New Framework.Converters.WJsonSerializer
                    Dim scriptObject As com.TheSilentGroup.Fluorine.ASObject = oJson.DeserializeObject(.TransferredData)
                    If Not scriptObject Is Nothing Then
                        ' A missing or blank expires_in gives 0 seconds.
                        expires = u.OverrideBlank(scriptObject("expires_in"), 0L, "")
                    End If
                Catch ex As Exception
                    appendError("Error refreshing token: " & ex.Message)
                End Try
            End With

            ' Any recorded error blocks the save, including errors raised as component events and
            ' errors from earlier calls.
            If Not hasErrors Then
                Call saveToken(expires)
                Call loadToken(mlCompanyKey, True)
            End If


        End Sub

        Private Sub _oAuth_OnError(sender As Object, e As nsoftware.IPWorksSSL.OauthErrorEventArgs) Handles _oAuth.OnError
            ' Component error events feed the same list, so they also stop getNewToken from
            ' saving.
            appendError("Error:" & e.Description)
        End Sub
    End Class
End Namespace

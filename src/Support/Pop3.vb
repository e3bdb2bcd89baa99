' Wraps Chilkat mail objects behind one abstract mailbox contract, so callers can list, fetch,
' delete and count messages whether the server speaks POP3 or IMAP. Pop3 holds the connection
' settings (server, user, password or OAuth token, SSL, port and debug flag) as public fields and
' exposes them through properties. The two subclasses copy those fields into a Chilkat MailMan or
' Imap object at the start of each operation. ReadMail and GetMailIDs leave their results in the
' shared bundle field, and GetMailIDs also sets mlMessageCount. FetchByID and DeleteByID set no
' connection settings, so one of the configuring methods must run first on the same instance.
Imports System.Runtime.InteropServices.Marshal

Namespace Support
''' <summary>
''' Settings are plain public fields, so subclasses and callers can read them directly. The
''' properties below only wrap them, except Debug, which maps onto the integer kDebug.
''' </summary>
Public MustInherit Class Pop3
    Public msPopServer As String = ""
    Public msPopUserID As String = ""
    Public msPopPassword As String = ""
    Public mbPopUseOAuth As Boolean = False
    Public msOAuthAccessToken As String = ""
    Public mbPopUseSSL As Boolean = False
    ''' <summary>
    ''' A value of 0 or less means no explicit port: Pop3Core then leaves the MailMan default in
    ''' place, and Pop3Imap uses 993.
    ''' </summary>
    Public mlPopPort As Long = 0
    ''' <summary>
    ''' Filled by GetMailIDs. It holds the number of headers fetched for POP3, or the UID count for
    ''' IMAP, where a failed UID query stores -1.
    ''' </summary>
    Public mlMessageCount As Integer = 0
    Public u As New Utilities
    ''' <summary>
    ''' Holds the result of the last ReadMail call, or of a POP3 GetMailIDs call, and stays Nothing
    ''' until one of them runs.
    ''' </summary>
    Public bundle As Chilkat.EmailBundle
    Public kDebug As Integer = 0
    Public MustOverride Sub ReadMail()
    Public MustOverride Function GetMailIDs() As Chilkat.StringArray
    Public MustOverride Function FetchByID(ID As String) As Chilkat.Email
    Public MustOverride Function DeleteByID(ID As String) As Boolean

    Public MustOverride Function GetMessageCount() As Long

    ''' <summary>
    ''' The base version returns Nothing, which converts to False, so only subclasses that override
    ''' it report a real session; Pop3Imap keeps this default.
    ''' </summary>
    Public Overridable Function BeginSession() As Boolean
        Return Nothing
    End Function

    Public Overridable Function EndSession() As Boolean
        Return Nothing
    End Function


    Public MustOverride Sub Dispose()
    Public MustOverride Function CanConnect() As Boolean
    Public MustOverride Function CanLogin() As Boolean
    Public MustOverride Function LastError() As String

    ''' <summary>
    ''' Reads as True whenever kDebug is nonzero, and setting it stores 1 or 0. In Pop3Core this
    ''' decides whether ReadMail leaves messages on the server.
    ''' </summary>
    Public Property Debug() As Boolean
        Get
            If (kDebug = 0) Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(value As Boolean)
            If (value = True) Then
                kDebug = 1
            Else
                kDebug = 0
            End If
        End Set
    End Property
    Public Property Server() As String
        Get
            Return msPopServer
        End Get
        Set(value As String)
            msPopServer = value
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return msPopUserID
        End Get
        Set(value As String)
            msPopUserID = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return msPopPassword
        End Get
        Set(value As String)
            msPopPassword = value
        End Set
    End Property
    Public Property UseOauth() As Boolean
        Get
            Return mbPopUseOAuth
        End Get
        Set(value As Boolean)
            mbPopUseOAuth = value
        End Set
    End Property
    Public Property OAuthAccessToken() As String
        Get
            Return msOAuthAccessToken
        End Get
        Set(value As String)
            msOAuthAccessToken = value
        End Set
    End Property
    Public Property UseSSL() As Boolean
        Get
            Return mbPopUseSSL
        End Get
        Set(value As Boolean)
            mbPopUseSSL = value
        End Set
    End Property
    Public Property Port() As Long
        Get
            Return mlPopPort
        End Get
        Set(value As Long)
            mlPopPort = value
        End Set
    End Property
End Class


Public Class Pop3Core
    Inherits Pop3

    ''' <summary>
    ''' Shared by ReadMail, GetMailIDs, FetchByID, DeleteByID, the session calls and
    ''' GetMessageCount, so settings copied in by one call stay in effect for later ones.
    ''' </summary>
    Private moMailMan As Chilkat.MailMan
    Public Sub New()
        moMailMan = New Chilkat.MailMan
        Dim glob As New Chilkat.Global

        glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")

    End Sub

    ''' <summary>
    ''' A non-empty OAuth token replaces the password: the password field is cleared, so later calls
    ''' that copy both into MailMan send only the token. mbPopUseOAuth is not set here, so
    ''' GetMessageCount and CanLogin still choose their path from the UseOauth property.
    ''' </summary>
    Public Sub New(ByVal sPopServer As String, ByVal sPopUserID As String, ByVal sPopPassword As String, Optional sOAuthAccessToken As String = "")

        ' Assign the server.
        msPopServer = sPopServer

        ' Assign the user ID
        msPopUserID = sPopUserID

        ' Add the password.
        msPopPassword = sPopPassword

        If sOAuthAccessToken.Length > 0 Then
            msOAuthAccessToken = sOAuthAccessToken
            msPopPassword = ""
        End If

        Dim glob As New Chilkat.Global
        glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        moMailMan = New Chilkat.MailMan

    End Sub


    ''' <summary>
    ''' Copies every setting into the MailMan and downloads the whole mailbox into bundle. With
    ''' Debug on, CopyMail fetches without removing messages from the server; otherwise TransferMail
    ''' downloads and removes them.
    ''' </summary>
    Public Overrides Sub ReadMail()
        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.OAuth2AccessToken = msOAuthAccessToken
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then
            moMailMan.MailPort = mlPopPort
        End If
        moMailMan.PopSsl = mbPopUseSSL
        If kDebug = 1 Then
            bundle = moMailMan.CopyMail
        Else
            bundle = moMailMan.TransferMail
        End If

    End Sub

    ''' <summary>
    ''' Passing 0 to GetAllHeaders fetches headers with no body lines, which is enough to count
    ''' messages and read their UIDLs. A failed fetch gives a count of 0 and a Nothing result.
    ''' </summary>
    Public Overrides Function GetMailIDs() As Chilkat.StringArray

        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.OAuth2AccessToken = msOAuthAccessToken
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then
            moMailMan.MailPort = mlPopPort
        End If
        moMailMan.PopSsl = mbPopUseSSL

        bundle = moMailMan.GetAllHeaders(0)
        If Not IsNothing(bundle) Then
            mlMessageCount = bundle.MessageCount

            Return bundle.GetUidls
        Else
            mlMessageCount = 0
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' ID is a POP3 UIDL as returned by GetMailIDs. No settings are copied here, so an earlier
    ''' configuring call must have set the host and credentials on moMailMan.
    ''' </summary>
    Public Overrides Function FetchByID(ID As String) As Chilkat.Email
        Return moMailMan.FetchEmail(ID)
    End Function

    Public Overrides Function DeleteByID(ID As String) As Boolean
        Return moMailMan.DeleteByUidl(ID)
    End Function

    ''' <summary>
    ''' Opens a POP3 session on the shared MailMan, so several FetchByID or DeleteByID calls can run
    ''' over one connection until EndSession closes it.
    ''' </summary>
    Public Overrides Function BeginSession() As Boolean
        Return moMailMan.Pop3BeginSession
    End Function

    Public Overrides Function EndSession() As Boolean
        Return moMailMan.Pop3EndSession
    End Function

    ''' <summary>
    ''' Uses a new local MailMan that hides the field of the same name, so only host, port and SSL
    ''' are tested. The shared object's settings and session are left untouched, and no credentials
    ''' are sent.
    ''' </summary>
    Public Overrides Function CanConnect() As Boolean
        Dim p As New Chilkat.Global
        p.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        Dim moMailMan = New Chilkat.MailMan
        moMailMan.MailHost = msPopServer
        If mlPopPort > 0 Then
            moMailMan.MailPort = mlPopPort
        End If
        moMailMan.PopSsl = mbPopUseSSL
        Return moMailMan.VerifyPopConnection
    End Function
    ''' <summary>
    ''' Also works on a separate local MailMan. The OAuth path connects and authenticates explicitly
    ''' and ends the session on success. If Pop3Connect fails, control reaches the end of the
    ''' function and the default False is returned. The other path relies on VerifyPopLogin alone.
    ''' </summary>
    Public Overrides Function CanLogin() As Boolean

        Dim glob As New Chilkat.Global
        glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        Dim moMailMan = New Chilkat.MailMan
        moMailMan.MailHost = msPopServer
        moMailMan.PopPassword = msPopPassword
        moMailMan.OAuth2AccessToken = msOAuthAccessToken
        moMailMan.PopUsername = msPopUserID

        If mlPopPort > 0 Then
            moMailMan.MailPort = mlPopPort
        End If
        moMailMan.PopSsl = mbPopUseSSL
        If mbPopUseOAuth = True Then
            moMailMan.PopPassword = ""
            If moMailMan.Pop3Connect Then
                If moMailMan.Pop3Authenticate Then
                    moMailMan.Pop3EndSession()
                    Return True
                Else
                    Return False

                End If
            End If
        Else
            If moMailMan.VerifyPopLogin Then
                Return True
            Else
                Return False
            End If
        End If

    End Function
    ''' <summary>
    ''' Unlike ReadMail, this chooses between password and token by the UseOauth flag and blanks the
    ''' other one on the shared MailMan, so the choice persists for later calls.
    ''' </summary>
    Public Overrides Function GetMessageCount() As Long
        moMailMan.MailHost = msPopServer
        If mbPopUseOAuth = True Then
            moMailMan.PopPassword = ""
            moMailMan.OAuth2AccessToken = msOAuthAccessToken
        Else
            moMailMan.PopPassword = msPopPassword
            moMailMan.OAuth2AccessToken = ""

        End If
        moMailMan.PopUsername = msPopUserID
        If mlPopPort > 0 Then
            moMailMan.MailPort = mlPopPort
        End If
        moMailMan.PopSsl = mbPopUseSSL
        ' Limits the connection attempt to 20 seconds, and the value stays set on the shared
        ' MailMan.
        moMailMan.ConnectTimeout = 20
        ' If connect or authenticate fails on the OAuth path, -1 is returned, as CheckMail returns
        ' on failure.
        If mbPopUseOAuth = True Then
            If moMailMan.Pop3Connect Then
                If moMailMan.Pop3Authenticate Then
                    Return moMailMan.CheckMail
                End If
            End If
        Else
            Return moMailMan.CheckMail
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Releases the shared MailMan; the local objects made by CanConnect and CanLogin are not
    ''' affected.
    ''' </summary>
    Public Overrides Sub Dispose()
        moMailMan.Dispose()
    End Sub

    ''' <summary>
    ''' The text describes only the last call on the shared MailMan. Failures inside CanConnect or
    ''' CanLogin, which use their own MailMan, do not appear here.
    ''' </summary>
    Public Overrides Function LastError() As String
        Return moMailMan.LastErrorText
    End Function
End Class

Public Class Pop3Imap
    Inherits Pop3

    ''' <summary>
    ''' Shared by every operation. The connection, login and selected Inbox left by one call are
    ''' what FetchByID and DeleteByID rely on.
    ''' </summary>
    Private oImap As Chilkat.Imap
    Dim success As Integer
    Public Sub New()
        Dim glob As New Chilkat.Global
        glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        oImap = New Chilkat.Imap()
    End Sub

    ''' <summary>
    ''' As in Pop3Core, a non-empty token clears the stored password. Unlike Pop3Core, the IMAP
    ''' methods pick XOAUTH2 by whether the token is non-empty, not by UseOauth.
    ''' </summary>
    Public Sub New(ByVal sPopServer As String, ByVal sPopUserID As String, ByVal sPopPassword As String, Optional sOAuthAccessToken As String = "")
        ' Assign the server.
        msPopServer = sPopServer

        ' Assign the user ID
        msPopUserID = sPopUserID

        ' Add the password.
        msPopPassword = sPopPassword


        If sOAuthAccessToken.Length > 0 Then
            msOAuthAccessToken = sOAuthAccessToken
            msPopPassword = ""
        End If

        Dim glob As New Chilkat.Global
        glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
        oImap = New Chilkat.Imap()
    End Sub

    ''' <summary>
    ''' Connects, logs in, selects Inbox, searches ALL and fetches every matching message into
    ''' bundle.
    ''' </summary>
    Public Overrides Sub ReadMail()

        ' A port of 0 or less falls back to 993, the IMAP over SSL port.
        If mlPopPort > 0 Then

            oImap.Port = mlPopPort
        Else
            oImap.Port = 993
        End If

        oImap.Ssl = mbPopUseSSL
        oImap.Connect(msPopServer)

        '  Assume we are connected by this point..
        If msOAuthAccessToken.Length > 0 Then
            ' XOAUTH2 makes Login send the access token in place of a password.
            oImap.AuthMethod = "XOAUTH2"
            oImap.Login(msPopUserID, msOAuthAccessToken)
        Else
            oImap.Login(msPopUserID, msPopPassword)
        End If

        oImap.SelectMailbox("Inbox")

        ' the Message Set
        Dim messageSet As Chilkat.MessageSet

        ' Search for something
        messageSet = oImap.Search("ALL", True)

        ' The True passed to Search makes the set hold UIDs, which FetchBundle then uses to
        ' download the full messages.
        bundle = oImap.FetchBundle(messageSet)

    End Sub
    ''' <summary>
    ''' Returns message UIDs as strings in set order; for example, UIDs 12 and 15 give "12" and
    ''' "15". msgs is created up front and never replaced, so when the UID query fails the result is
    ''' an empty array rather than Nothing, and mlMessageCount is -1.
    ''' </summary>
    Public Overrides Function GetMailIDs() As Chilkat.StringArray
        ' the Message Set
        Dim messageSet As Chilkat.MessageSet
        Dim msgs As New Chilkat.StringArray

        If mlPopPort > 0 Then
            oImap.Port = mlPopPort
        Else
            oImap.Port = 993
        End If

        oImap.Ssl = mbPopUseSSL
        oImap.Connect(msPopServer)

        '  Assume we are connected by this point..
        If msOAuthAccessToken.Length > 0 Then
            oImap.AuthMethod = "XOAUTH2"
            oImap.Login(msPopUserID, msOAuthAccessToken)
        Else
            oImap.Login(msPopUserID, msPopPassword)
        End If

        oImap.SelectMailbox("Inbox")

        messageSet = oImap.GetAllUids

        If Not messageSet Is Nothing Then
            mlMessageCount = messageSet.Count

            For iRow = 0 To messageSet.Count - 1
                msgs.Append(messageSet.GetId(iRow))
            Next
        Else
            mlMessageCount = -1
        End If

        If Not IsNothing(msgs) Then

            Return msgs
        Else
            Return Nothing
        End If
    End Function
    Public Overrides Function FetchByID(ID As String) As Chilkat.Email
        ' ID must be a numeric UID string: "42" becomes 42 through Long to UInteger, while a
        ' non-numeric or negative value throws. True tells FetchSingle that the number is a UID,
        ' not a sequence number.
        Return oImap.FetchSingle(CUInt(CLng(ID)), True)
    End Function

    ''' <summary>
    ''' Marks the message with the IMAP Deleted flag by UID and then expunges. Expunge permanently
    ''' removes every message in the selected mailbox that carries that flag, not only this one.
    ''' </summary>
    Public Overrides Function DeleteByID(ID As String) As Boolean
        oImap.SetFlag(CUInt(CLng(ID)), True, "Deleted", 1)
        Return oImap.Expunge
    End Function
    ''' <summary>
    ''' Creates the Imap object if the field is Nothing, then tests only the connection. The
    ''' connection stays open on oImap afterward.
    ''' </summary>
    Public Overrides Function CanConnect() As Boolean
        If oImap Is Nothing Then
            Dim glob As New Chilkat.Global
            glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
            oImap = New Chilkat.Imap()

        End If

        If mlPopPort > 0 Then

            oImap.Port = mlPopPort
        Else
            oImap.Port = 993
        End If

        oImap.Ssl = mbPopUseSSL
        If oImap.Connect(msPopServer) Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Login success alone is not enough: the method also selects Inbox and reads all UIDs,
    ''' returning True once a UID set comes back, even an empty one. Any exception in that step, or
    ''' a failed connect or login, yields False.
    ''' </summary>
    Public Overrides Function CanLogin() As Boolean
        If oImap Is Nothing Then
            Dim glob As New Chilkat.Global
            glob.UnlockBundle("YOUR_CHILKAT_UNLOCK_CODE")
            oImap = New Chilkat.Imap()

        End If

        If mlPopPort > 0 Then

            oImap.Port = mlPopPort
        Else
            oImap.Port = 993
        End If

        oImap.Ssl = mbPopUseSSL
        If oImap.Connect(msPopServer) Then
            If msOAuthAccessToken.Length > 0 Then
                oImap.AuthMethod = "XOAUTH2"
                If oImap.Login(msPopUserID, msOAuthAccessToken) Then
                    Dim messageSet As Chilkat.MessageSet
                    Try
                        oImap.SelectMailbox("Inbox")
                        messageSet = oImap.GetAllUids
                        If Not messageSet Is Nothing Then
                            If Not messageSet.Count < 0 Then
                                Return True
                            End If
                        End If

                    Catch ex As Exception
                        Return False
                    End Try

                End If
            Else

                If oImap.Login(msPopUserID, msPopPassword) Then
                    Dim messageSet As Chilkat.MessageSet
                    Try
                        oImap.SelectMailbox("Inbox")
                        messageSet = oImap.GetAllUids
                        If Not messageSet Is Nothing Then
                            If Not messageSet.Count < 0 Then
                                Return True
                            End If
                        End If

                    Catch ex As Exception
                        Return False
                    End Try

                End If
            End If
            Return False
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Uses the same connect, login and select sequence as GetMailIDs. Returns the number of UIDs
    ''' in Inbox, or -1 when the UID query returns Nothing, and leaves mlMessageCount unchanged.
    ''' </summary>
    Public Overrides Function GetMessageCount() As Long

        If mlPopPort > 0 Then

            oImap.Port = mlPopPort
        Else
            oImap.Port = 993
        End If

        oImap.Ssl = mbPopUseSSL
        oImap.Connect(msPopServer)

        '  Assume we are connected by this point..
        If msOAuthAccessToken.Length > 0 Then
            oImap.AuthMethod = "XOAUTH2"
            oImap.Login(msPopUserID, msOAuthAccessToken)
        Else
            oImap.Login(msPopUserID, msPopPassword)
        End If

        oImap.SelectMailbox("Inbox")
        Dim messageSet As Chilkat.MessageSet
        messageSet = oImap.GetAllUids()
        If messageSet Is Nothing Then
            Return -1
        End If
        Return messageSet.Count
    End Function

    Public Overrides Sub Dispose()
        oImap.Dispose()
    End Sub

    ''' <summary>
    ''' Unlike in Pop3Core, the IMAP checks reuse oImap, so this text also covers CanConnect and
    ''' CanLogin failures.
    ''' </summary>
    Public Overrides Function LastError() As String
        Return oImap.LastErrorText
    End Function
End Class


End Namespace

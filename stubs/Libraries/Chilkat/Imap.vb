' Stand-in replacing the Chilkat library (not served): Imap and MessageSet, with only the members
' the program calls. IMAP is handed to MailKit's ImapClient.
Imports MailKit
Imports MailKit.Net.Imap
Imports MailKit.Search
Imports MailKit.Security

Namespace Chilkat

    Public Class Imap
        Inherits LastErrorBase

        Private moImap As ImapClient
        Private moFolder As IMailFolder

        Public Property Port As Integer = 143
        ''' <summary>TLS from the start of the connection.</summary>
        Public Property Ssl As Boolean
        ''' <summary>"XOAUTH2" makes Login take an OAuth2 access token in place of the password.</summary>
        Public Property AuthMethod As String = ""

        ''' <summary>Connects afresh, dropping any earlier connection.</summary>
        Public Function Connect(ByVal domainName As String) As Boolean
            Return Attempt(Sub()
                               Dispose()
                               moImap = New ImapClient()
                               moImap.CheckCertificateRevocation = False
                               moImap.Connect(domainName, Port, If(Ssl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
                           End Sub)
        End Function

        Private Function Client() As ImapClient
            If moImap Is Nothing OrElse Not moImap.IsConnected Then Throw New InvalidOperationException("Not connected to an IMAP server.")
            Return moImap
        End Function

        Private Function Folder() As IMailFolder
            If moFolder Is Nothing OrElse Not moFolder.IsOpen Then Throw New InvalidOperationException("No mailbox is selected.")
            Return moFolder
        End Function

        Public Function Login(ByVal loginName As String, ByVal password As String) As Boolean
            Return Attempt(Sub()
                               If String.Equals(AuthMethod, "XOAUTH2", StringComparison.OrdinalIgnoreCase) Then
                                   Client().Authenticate(New SaslMechanismOAuth2(loginName, password))
                               Else
                                   Client().Authenticate(loginName, password)
                               End If
                           End Sub)
        End Function

        ''' <summary>Opens the mailbox read-write; INBOX matches in any case.</summary>
        Public Function SelectMailbox(ByVal mailbox As String) As Boolean
            Return Attempt(Sub()
                               moFolder = If(String.Equals(mailbox, "INBOX", StringComparison.OrdinalIgnoreCase), Client().Inbox, Client().GetFolder(mailbox))
                               moFolder.Open(FolderAccess.ReadWrite)
                           End Sub)
        End Function

        ''' <summary>
        ''' Sends the criteria as given to UID SEARCH. Only UIDs are returned, so bUid must be True.
        ''' </summary>
        Public Function Search(ByVal criteria As String, ByVal bUid As Boolean) As MessageSet
            Return Attempt(Of MessageSet)(Nothing, Function()
                                                       ' Chilkat's Imap.Search returns sequence numbers
                                                       ' when bUid is False, but this stub fails that call,
                                                       ' giving Nothing and setting LastErrorText.
                                                       If Not bUid Then Throw New NotSupportedException("Search returns UIDs only.")
                                                       Return New MessageSet(DirectCast(Folder(), ImapFolder).Search(criteria).UniqueIds)
                                                   End Function)
        End Function

        Public Function GetAllUids() As MessageSet
            Return Attempt(Of MessageSet)(Nothing, Function() New MessageSet(Folder().Search(SearchQuery.All)))
        End Function

        Public Function FetchBundle(ByVal messageSet As MessageSet) As EmailBundle
            Return Attempt(Of EmailBundle)(Nothing, Function()
                                                        Dim oBundle As New EmailBundle
                                                        For Each uId In messageSet.Ids
                                                            oBundle.Emails.Add(New Email(Folder().GetMessage(New UniqueId(uId)), uId.ToString()))
                                                        Next
                                                        Return oBundle
                                                    End Function)
        End Function

        ''' <summary>msgId is a UID when bUid is True, else a 1-based sequence number.</summary>
        Public Function FetchSingle(ByVal msgId As UInteger, ByVal bUid As Boolean) As Email
            Return Attempt(Of Email)(Nothing, Function()
                                                  If bUid Then
                                                      Return New Email(Folder().GetMessage(New UniqueId(msgId)), msgId.ToString())
                                                  End If
                                                  Return New Email(Folder().GetMessage(CInt(msgId) - 1), msgId.ToString())
                                              End Function)
        End Function

        ''' <summary>flagName is a system flag such as "Deleted" or "\Seen"; value 1 sets it, 0 clears it.</summary>
        Public Function SetFlag(ByVal msgId As UInteger, ByVal bUid As Boolean, ByVal flagName As String, ByVal value As Integer) As Boolean
            Return Attempt(Sub()
                               ' Enum.Parse knows only MailKit's MessageFlags names, so a custom
                               ' keyword such as "$label1" throws and SetFlag returns False,
                               ' whereas Chilkat's SetFlag also sets custom keyword flags.
                               Dim eFlag = DirectCast([Enum].Parse(GetType(MessageFlags), flagName.TrimStart("\"c), True), MessageFlags)
                               If bUid And value = 1 Then
                                   Folder().AddFlags(New UniqueId(msgId), eFlag, True)
                               ElseIf bUid Then
                                   Folder().RemoveFlags(New UniqueId(msgId), eFlag, True)
                               ElseIf value = 1 Then
                                   Folder().AddFlags(CInt(msgId) - 1, eFlag, True)
                               Else
                                   Folder().RemoveFlags(CInt(msgId) - 1, eFlag, True)
                               End If
                           End Sub)
        End Function

        ''' <summary>Removes every message flagged Deleted from the selected mailbox.</summary>
        Public Function Expunge() As Boolean
            Return Attempt(Sub() Folder().Expunge())
        End Function

        Public Sub Dispose()
            If moImap Is Nothing Then Return
            Try
                If moImap.IsConnected Then moImap.Disconnect(True)
            Catch ex As Exception
                LastErrorText = ex.Message
            End Try
            moImap.Dispose()
            moImap = Nothing
            moFolder = Nothing
        End Sub
    End Class

    ''' <summary>IMAP UIDs, indexed from 0.</summary>
    Public Class MessageSet
        ''' <summary>
        ''' Unlike Chilkat's MessageSet, which can hold either UIDs or sequence numbers, this one is
        ''' only ever filled with UIDs.
        ''' </summary>
        Friend ReadOnly Ids As New List(Of UInteger)

        Friend Sub New(ByVal oUids As IEnumerable(Of UniqueId))
            For Each oUid In oUids
                Ids.Add(oUid.Id)
            Next
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Ids.Count
            End Get
        End Property

        Public Function GetId(ByVal index As Integer) As UInteger
            Return Ids(index)
        End Function
    End Class

End Namespace

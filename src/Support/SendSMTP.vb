Option Strict Off
Option Explicit On

Imports System.IO

Namespace Support
    ''' <summary>
    ''' Sends the mail queued for the companies that use their own SMTP server. Each such company
    ''' (top level, active, SMTPServer set in tPreference) has its queue folder under the site's
    ''' SMTPPath, named by its CompanyKey, that holds one .eml file per message. Each file is sent
    ''' with the SMTP class, which applies the company's server, sign-in and e-mail options and
    ''' records every send through sptEmailSendLogInsert. A sent file is deleted; a file that fails
    ''' stays for the next pass.
    ''' </summary>
    Public Class SendSMTP

        Private d As DAL
        Private u As New Utilities

        Public Sub New(ByVal connectionString As String)
            d = New DAL(connectionString)
        End Sub

        ''' <summary>
        ''' Appends one line to MessagesSMTP.txt in the application base folder. A failed write is
        ''' swallowed.
        ''' </summary>
        Private Sub LogMessage(ByVal ms As String)
            Common.LogMessage(Now.ToString & " " & ms, "MessagesSMTP.txt", True)
        End Sub

        ''' <summary>
        ''' Takes the same companies that Process counts before it starts this job and sends every
        ''' .eml file in each one's queue folder. A missing folder means nothing is queued.
        ''' </summary>
        Public Sub process(ByVal settings As Config)
            Try
                Dim sPath As String
                Dim dr As DataRow
                Dim dt As DataTable = d.ExecuteDataTable(CommandType.Text, "select c.CompanyKey from tPreference p (nolock) inner join tCompany c (nolock) on p.CompanyKey = c.CompanyKey " &
                                                         "where c.OwnerCompanyKey is null and c.Active = 1 and ISNULL(p.SMTPServer, '') > ''")

                For Each dr In dt.Rows
                    sPath = u.EndsWith(u.OverrideNull(settings.SMTPPath), "\") & dr("CompanyKey")
                    If Directory.Exists(sPath) Then
                        For Each sFile As String In Directory.GetFiles(sPath, "*.eml")
                            SendFile(settings, dr("CompanyKey"), sFile)
                        Next
                    End If
                Next
            Catch ex As Exception
                LogMessage("process: " & ex.Message & " " & ex.StackTrace)
            End Try
        End Sub

        ''' <summary>
        ''' Sends one queued message as it stands: its own From and recipients, one SMTP transaction
        ''' for all of them. The site SMTP settings go in first, as EmailV2 sets them, and SendMail
        ''' then replaces them with the company's own.
        ''' </summary>
        Private Sub SendFile(ByVal settings As Config, ByVal lCompanyKey As Long, ByVal sFile As String)
            Try
                Dim oSMTP As New SMTP("", False, u.OverrideNull(settings.NonSSOPrefix), settings)
                With oSMTP
                    .d = d
                    .SMTPServer = u.OverrideNull(settings.SMTPServer)
                    .SMTPUserID = u.OverrideNull(settings.SMTPUserID)
                    .SMTPPassword = u.OverrideNull(settings.SMTPPassword)
                    .SMTPAuthMethod = u.OverrideNull(settings.SMTPAuthMethod)
                    .SMTPPort = u.OverrideBlank(settings.SMTPPort, 25)
                    .SMTPSSL = settings.SMTPSSL
                    ' The mail's To and Cc addresses go into Recipients, as other callers give theirs:
                    ' with SendIndividual off SendMail lists them all in To, logs each and sends one
                    ' message, and never hands it back to a queue.
                    .SendIndividual = False
                    If Not .Email.LoadEml(sFile) Then
                        LogMessage("Unable to read " & sFile & ": " & .Email.LastErrorText)
                        Return
                    End If
                    For i As Integer = 0 To .Email.NumTo - 1
                        .AddTo(.Email.GetToAddr(i))
                    Next
                    For i As Integer = 0 To .Email.NumCC - 1
                        .AddTo(.Email.GetCcAddr(i))
                    Next
                    .Email.ClearTo()
                    .Email.ClearCC()
                    If .SendMail(lCompanyKey) Then
                        File.Delete(sFile)
                        LogMessage("Sent " & sFile)
                    Else
                        LogMessage("Not sent, kept for the next pass: " & sFile & " " & .LastError)
                    End If
                End With
            Catch ex As Exception
                LogMessage("SendFile: " & sFile & " " & ex.Message)
            End Try
        End Sub

    End Class
End Namespace

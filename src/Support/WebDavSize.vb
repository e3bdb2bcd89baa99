' Measures how much disk space each WebDav company uses and stores the totals in tPreference.
' getWebDavSize reads the keys of companies with UsingWebDav = 1 and builds a folder path from
' filePath and each key. It adds the active and archive subfolder sizes together as the project
' size and takes the reviews subfolder as the review size, then writes both values with a UTC
' timestamp. The shared Utilities instance gathers errors from FolderSize, so its error count is
' checked and cleared after each measurement. Log lines go to a text file only when the
' AllLogging.txt marker exists or the write is forced.
Namespace Support
Public Class WebDavSize
    Public Const ACTIVE_FOLDER As String = "active"
    Public Const ARCHIVE_FOLDER As String = "archive"
    Public Const ATTACHMENT_FOLDER As String = "attachments"
    Public Const REVIEW_FOLDER As String = "reviews"
    Private d As DAL
    Private u As New Utilities
    Private filePath As String = ""

    Public Sub New(sConn As String, filePath As String)
        d = New DAL(sConn)

        Me.filePath = filePath
    End Sub

    Public Sub getWebDavSize()
        Me.logError("Beginning WebDavSize")
        d.RemoveParameters()
        Dim cView As DataView = d.ExecuteDataView(CommandType.Text, "SELECT CompanyKey FROM tPreference (nolock) WHERE UsingWebDav = 1")
        If d.Populated Then
            Me.logError("Company Count: " & cView.Count)
            Dim companyKey As Long
            For Each row As DataRowView In cView
                ' A null CompanyKey becomes 0, and the check below skips that row.
                companyKey = u.OverrideNull(row.Item("CompanyKey"), CLng(0))
                If companyKey > 0 Then
                    Try
                        Dim companyPath As String = u.EndsWith(filePath, "\") & companyKey
                        Me.logError("companyPath: " & companyPath)

                        Dim projectSize As Long = u.FolderSize(u.EndsWith(companyPath, "\") & ACTIVE_FOLDER) + u.FolderSize(u.EndsWith(companyPath, "\") & ARCHIVE_FOLDER)
                        ' FolderSize reports problems through u's error list, not by throwing, so
                        ' the error count must be read here.
                        If u.ErrorCount > 0 Then
                            Me.logError("Error getting project size: " & u.ErrorGetHTML(False))
                            ' Clearing the errors keeps this company's project errors out of the
                            ' review-size check below and out of later companies.
                            u.ErrorClearAll()
                        End If
                        Me.logError("projectSize: " & projectSize)

                        Dim reviewSize As Long = u.FolderSize(u.EndsWith(companyPath, "\") & REVIEW_FOLDER)
                        If u.ErrorCount > 0 Then
                            Me.logError("Error getting review size: " & u.ErrorGetHTML(False))
                            u.ErrorClearAll()
                        End If
                        Me.logError("reviewSize: " & reviewSize)

                        d.RemoveParameters()
                        ' Both sizes are saved even if they were logged as errors above, and
                        ' FileSizeDate records when the measurement was taken.
                        d.ExecNonQuery(CommandType.Text, "UPDATE tPreference SET ProjectFileSize = " & projectSize & ", ReviewFileSize = " & reviewSize & ", FileSizeDate = GETUTCDATE() WHERE CompanyKey = " & companyKey)
                    Catch ex As Exception
                        ' A failure for one company is always written to the log, and the loop
                        ' moves on to the next company.
                        Me.logError("Error getting folder sizes: " & ex.Message, True)
                    End Try
                End If
            Next
        End If
    End Sub

    Private Sub logError(sMessage As String, Optional ForceWrite As Boolean = False)
        Try
            ' Routine messages are written only when AllLogging.txt is in the application folder,
            ' while forced messages are always written; any logging failure is swallowed.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
                Dim writer As New System.IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessageWebDavSize.txt", True)
                writer.WriteLine(sMessage)
                writer.Close()
                writer = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
End Namespace

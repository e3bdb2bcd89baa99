' Finds posted journal entries flagged to auto-reverse that have no reversing entry yet, and
' reverses each one once its reversal date has passed. DAL runs the query and the stored
' procedure, Functions records an event for each reversal, and Utilities supplies helper checks.
' The constructor must run first, because it creates the DAL and Functions objects that
' ReverseEntries uses. Any exception is caught and written to a text file through LogMessage, even
' when logging is off.
Imports System.IO
Imports WelneLio.Support

Namespace Support
    Public Class JournalEntry
        Private d As DAL
        Private u As New Utilities
        Private f As Functions
        Private loggingActive As Boolean = False

        Public Sub New(ByVal sConn As String, ByVal loggingActive As Boolean)
            d = New DAL(sConn)
            f = New Functions(sConn)
            Me.loggingActive = loggingActive
        End Sub
        Public Sub ReverseEntries()
            Try
                ' Selects entries posted on or before today with AutoReverse set, where a null
                ' ReversingEntry counts as 0.
                Dim dv As DataView = d.ExecuteDataView(CommandType.Text, "Select * from tJournalEntry (NOLOCK) Where Posted = 1 And PostingDate <= '" & Now.ToShortDateString & "' and AutoReverse = 1 and ISNULL(ReversingEntry, 0) = 0")
                If d.Populated Then
                    Dim re As DataRowView
                    For Each re In dv
                        Dim revDate As Date = re("PostingDate")
                        revDate = revDate.AddMonths(1)
                        ' Example: posted 1/15/2024 becomes 2/15/2024, then 2/1/2024. December
                        ' rolls over to January of the next year. The Date is built from its parts,
                        ' so the result does not depend on the culture.
                        revDate = New Date(revDate.Year, revDate.Month, 1)
                        ' Example: an entry posted 1/15/2024 gets a reversal date of 2/1/2024 and
                        ' is skipped until then; it matches the query on every run until it is
                        ' reversed.
                        If revDate < Now Then
                            d.RemoveParameters()
                            d.AddParameter("@JournalEntryKey", re("JournalEntryKey"))
                            d.AddParameter("@ReversingDate", revDate.ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture))
                            d.ExecNonQuery("sptJournalEntryReverse")
                            ' The "-REV" number appears only in the event text.
                            Dim enNumber As String = re("JournalNumber") + "-REV"
                            f.LogEvent(u.OverrideBlank(re("PostedByKey"), re("EnteredBy")), "Journal Entry", re("JournalEntryKey"), "Posted", 0, "Journal Number " & enNumber & " was automatically posted", CStr(re("JournalEntryKey")))
                        End If
                    Next
                End If
            Catch ex As Exception
                LogMessage(ex.Message & ex.StackTrace, True)
            End Try
        End Sub
        Public Sub LogMessage(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False)
            Try
                ' Appends a line when AllLogging.txt exists in the application folder, when
                ' ForceWrite is set, or when logging was turned on in the constructor.
                If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or loggingActive Then
                    Dim strm As New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesJournalEntry.txt", True)
                    strm.WriteLine(Now.ToString & " " & ms)
                    strm.Close()
                    strm = Nothing
                End If
            Catch ex As Exception
                'do nothing
            End Try
        End Sub

    End Class

End Namespace

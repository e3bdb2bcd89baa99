''' <summary>ReverseJournalEntries: posted auto-reverse entries are reversed from the first of the month after posting.</summary>
Public Class ReverseJournalEntriesTests
    <Fact>
    Public Sub ReversesOnlyEntriesWhoseReversingMonthHasBegun()
        Dim dteOld As Date = Today.AddMonths(-2)
        Dim sScript As String =
            <script>
                <reply sql="from tJournalEntry">
                    <result>
                        <col name="JournalEntryKey" type="int"/>
                        <col name="JournalNumber" type="nvarchar(50)"/>
                        <col name="PostingDate" type="datetime"/>
                        <col name="PostedByKey" type="int"/>
                        <col name="EnteredBy" type="int"/>
                        <row JournalEntryKey="11" JournalNumber="JE100" PostingDate=<%= dteOld.ToString("yyyy-MM-dd") %> EnteredBy="7"/>
                        <row JournalEntryKey="12" JournalNumber="JE101" PostingDate=<%= Today.ToString("yyyy-MM-dd") %> PostedByKey="8" EnteredBy="7"/>
                        <row JournalEntryKey="13" JournalNumber="JE102" PostingDate=<%= dteOld.AddMonths(-1).ToString("yyyy-MM-dd") %> PostedByKey="8" EnteredBy="7"/>
                    </result>
                </reply>
            </script>.ToString()

        Using h As New JobHarness(sScript)
            h.Run(Support.Process.enService.ReverseJournalEntries)

            ' The entries posted in earlier months are due (not the one posted this month); a reversal is dated the
            ' first of the month after posting.
            Dim colReverse = h.Calls("sptJournalEntryReverse")
            Assert.Equal({11, 13}, colReverse.Select(Function(r) CInt(r.Param("@JournalEntryKey"))))
            Dim dteFirst As Date = dteOld.AddMonths(1)
            Assert.Equal(New Date(dteFirst.Year, dteFirst.Month, 1).ToString("M/d/yyyy"), colReverse(0).Param("@ReversingDate"))
            Assert.Contains("PostingDate <= '" & Today.ToString("M/d/yyyy") & "'", Assert.Single(h.Calls("from tJournalEntry")).Text)

            ' The action log names the reversing entry and its poster or, with none, the user who entered it.
            Dim colLog = h.Calls("sptActionLogInsert")
            Assert.Equal({7, 8}, colLog.Select(Function(r) CInt(r.Param("@UserKey"))))
            Assert.Equal(11, CInt(colLog(0).Param("@EntityKey")))
            Assert.Equal("Journal Number JE100-REV was automatically posted", colLog(0).Param("@Comments"))
        End Using
    End Sub
End Class

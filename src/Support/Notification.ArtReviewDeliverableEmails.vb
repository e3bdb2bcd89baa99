' Two private functions of the Notification class build HTML email content for review deliverables
' from stored-procedure results. Each one clears and sets parameters on d, runs a stored procedure
' through ExecuteDataset, and returns an empty string when d.Populated is false. Otherwise it
' walks the first table row by row and appends markup to a single string. ArtReviewReminder writes
' its own inline-styled cards and wraps them in a full html document. DailyDeliverableStatusEmail
' builds its output from EmailBase helpers, groups rows under project and deliverable headings,
' and returns only the body fragment.
Imports nsoftware.InEBank
Imports System.Data.Common
Imports WelneLio.DORLEMEXApi
Imports com.TheSilentGroup.Fluorine
Imports nsoftware.IPWorksSSL
Imports PreMailer.Net
Imports System.Web
Imports System.Web.UI.WebControls

Namespace Support
Partial Public Class Notification

    Private Function ArtReviewReminder(ByRef lUserKey As Long, ByRef CompanyKey As Long) As String
        Dim drv As DataRowView
        Dim sMainBody As String = ""
        d.RemoveParameters()
        d.AddParameter("@UserKey", lUserKey, 0, 0)
        ' The value 3 is fixed here. The procedure receives it as @DueInDays, and nothing else in
        ' this function uses it.
        d.AddParameter("@DueInDays", 3, 0, 0)

        Dim ds As DataSet = d.ExecuteDataset("sptUserPreferenceArtReviewReminder")

        ' The Populated check comes before ds.Tables(0) is read, so a result without data ends the
        ' function early.
        If Not d.Populated Then
            Return ""
        End If

        Dim dv As DataView = ds.Tables(0).DefaultView

        For Each drv In dv

            sMainBody = sMainBody & "<div class='content' style='border-radius: 15px 15px;background-color: #eee;width:95%; padding: 5px 10px 20px 10px; margin-top:10px;'>"
            ' Text taken from each row is HTML-encoded before it goes into the markup. The
            ' deliverable, project number and project name are also upper-cased.
            sMainBody = sMainBody & "<h3 style='color:#454545;padding:0 0 0 10px;'>" & HttpUtility.HtmlEncode(u.OverrideBlank(drv("DeliverableName")).ToUpper())
            ' The DueInDays value picks the suffix. For example, -4 gives "4 days over due", 0
            ' gives "Due now", 1 gives "Due tomorrow", and 5 gives "Due in 5 days".
            If u.OverrideBlank(drv("DueInDays"), 0, "") < 0 Then
                sMainBody = sMainBody & " - <span style='color:#C53727;'>" & Math.Abs(u.OverrideBlank(drv("DueInDays"), 0, "")) & "</span> days over due "
            Else
                If u.OverrideBlank(drv("DueInDays"), 0, "") = 0 Then
                    sMainBody = sMainBody & " - <span style='color:#C53727'>Due now</span>"
                Else
                    If u.OverrideBlank(drv("DueInDays"), 0, "") = 1 Then
                        sMainBody = sMainBody & " - <span>Due tomorrow</span>"
                    Else
                        sMainBody = sMainBody & " - <span>Due in " & Math.Abs(u.OverrideBlank(drv("DueInDays"), 0, "")) & "</span> days"
                    End If
                End If
            End If
            sMainBody = sMainBody & "</h3>"
            sMainBody = sMainBody & "<h4 style='color:#181818;padding:0 0 0 10px;'>" & HttpUtility.HtmlEncode(u.OverrideBlank(drv("ProjectNumber")).ToUpper()) & " - " & HttpUtility.HtmlEncode(u.OverrideBlank(drv("ProjectName")).ToUpper()) & "</h4>"
            sMainBody = sMainBody & "<p style='padding:0px 10px 5px 10px;'>" & HttpUtility.HtmlEncode(u.OverrideBlank(drv("Instructions"))) & "</p>"
            ' GenerateURL(drv) is called twice for each row: once for the href and once for the
            ' plain-text copy below it.
            sMainBody = sMainBody & "<a style='padding:0px 10px 5px 10px;' href=""" & GenerateURL(drv) & """>Click here to view this item</a>"
            sMainBody = sMainBody & "<p style='padding:10px 10px 0px 10px;font-size:9px;text-decoration:none'>"
            sMainBody = sMainBody & "If the above link doesn't work cut and paste this url into your browser:<br/>" & GenerateURL(drv) & "</p>"
            ' The forwarding warning is written inside every card, so a reminder with several rows
            ' repeats it once per row.
            sMainBody = sMainBody & "<b><span style='padding:10px 10px 0px 10px;font-size:12px;color:#C53727;'>WARNING:</span></b><span style='font-size:9px;'>This email contains a private token for you only. Use the ""Invite Others"" option within the review application if you wish to forward this email. If you forward this email to another person, that person can click this email link and log into Evrebex as you.</span>"

            sMainBody = sMainBody & "</div><br/>"
        Next

        ' The page wrapper and heading are added only when at least one row produced markup. When
        ' no rows come back, the result is an empty string.
        If Len(sMainBody) > 0 Then

            Dim sHTML As String = "<html><head><style type'text/css'></style></head><body>"
            Dim sHead As String = "<div style='width:100%; padding:10px;'> <h2 style='color:#C53727'>Review Reminder Alert</h2>"
            Dim sFoot As String = "</body></html>"

            Return sHTML & sHead & sMainBody & sFoot
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Project and deliverable headings are written whenever the key differs from the previous row.
    ''' Rows for one project therefore need to be adjacent in the result, or that project's heading
    ''' is written again.
    ''' </summary>
    Private Function DailyDeliverableStatusEmail(ByRef lUserKey As Long, ByRef CompanyKey As Long, Value1 As Long, Value2 As Long) As String
        Dim drv As DataRowView
        Dim sMainBody As String = ""
        ' Both keys start at 0, so the first row opens headings unless its key is 0.
        Dim lLastReviewDeliverableKey As Long = 0
        Dim lLastProjectKey As Long = 0

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey, 0, 0)
        d.AddParameter("@UserKey", lUserKey, 0, 0)
        d.AddParameter("@Value1", Value1, 0, 0)
        d.AddParameter("@Value2", Value2, 0, 0)

        Dim ds As DataSet = d.ExecuteDataset("sptUserPreferenceDeliverableStatus")

        If Not d.Populated Then
            Return ""
        End If

        Dim dv As DataView = ds.Tables(0).DefaultView
        Dim lCulture As Long = s.Culture(CompanyKey)
        ' bWriting records whether beginSection has been called. This means endSection only ever
        ' closes a section that was actually opened.
        Dim bWriting As Boolean = False

        For Each drv In dv
            ' The previous project's section is closed before the next one begins, which keeps the
            ' begin and end calls balanced.
            If lLastProjectKey <> drv("ProjectKey") Then
                If bWriting = True Then
                    sMainBody = sMainBody & EmailBase.endSection()
                End If

                sMainBody = sMainBody & EmailBase.spacing(3)
                sMainBody = sMainBody & EmailBase.beginSection(drv("ProjectNumber") & " " & drv("ProjectName"), "", 0, EmailBase.EmailTextSize.Medium, True)
                bWriting = True
                lLastProjectKey = drv("ProjectKey")
            End If

            If lLastReviewDeliverableKey <> drv("ReviewDeliverableKey") Then
                sMainBody = sMainBody & EmailBase.spacing(3)
                sMainBody = sMainBody & EmailBase.valueOnly(drv("DeliverableName"), EmailBase.EmailTextColor.Bold, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                ' The due-date line is skipped when DueDate is DBNull.
                If Not IsDBNull(drv("DueDate")) Then
                    sMainBody = sMainBody & EmailBase.valueOnly("(Due: " & u.FormatDate(drv("DueDate"), lCulture, 1) & ")", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                End If
                sMainBody = sMainBody & EmailBase.valueOnly(drv("RoundName") & " - " & drv("Subject"), EmailBase.EmailTextColor.Normal, 5, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                lLastReviewDeliverableKey = drv("ReviewDeliverableKey")
            End If

            ' Every row adds one User line. A deliverable with three user rows lists three users
            ' under a single heading.
            sMainBody = sMainBody & EmailBase.labelAndValue("User", drv("UserName"), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)

            ' Action codes 0 to 3 add a status line. Any other value leaves only the User line for
            ' that row.
            Select Case drv("Action")
                Case 0 '	Assigned
                    Dim dtUserDueDate As Date = drv("UserDueDate")
                    Dim sOutboundText As String = u.FormatDate(dtUserDueDate, lCulture, 1)

                    ' The time is shown only when the hour or minute is non-zero. A due time of
                    ' 14:30 prints both date and time, while midnight prints the date alone.
                    If dtUserDueDate.Hour > 0 Or dtUserDueDate.Minute > 0 Then
                        sOutboundText &= " " & u.FormatTime(dtUserDueDate, lCulture)
                    End If
                    sMainBody = sMainBody & EmailBase.labelAndValue("Due", sOutboundText, False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                Case 1	'	Approved
                    ' A WithChanges value of 1, after OverrideNull, selects the "Approved With
                    ' Changes" wording.
                    If u.OverrideNull(drv("WithChanges"), 0) = 1 Then
                        sMainBody = sMainBody & EmailBase.valueOnly("Approved With Changes", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    Else
                        sMainBody = sMainBody & EmailBase.valueOnly("Approved", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                Case 2	'	Rejected
                    sMainBody = sMainBody & EmailBase.valueOnly("Rejected", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                Case 3   'Skipped
                    sMainBody = sMainBody & EmailBase.valueOnly("Skipped", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
            End Select

            sMainBody = sMainBody & EmailBase.spacing(3)
        Next

        ' This closes the last project's section, because the loop only closes a section when a
        ' new project starts.
        If bWriting = True Then
            sMainBody = sMainBody & EmailBase.endSection()
        End If

        ' Unlike ArtReviewReminder, this returns a fragment with no html or body wrapper. It
        ' returns an empty string when there are no rows.
        Return sMainBody

    End Function

End Class
End Namespace

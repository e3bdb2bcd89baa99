Imports com.TheSilentGroup.Fluorine
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Net.Mail
Imports System.Web
Imports Google.GData.Calendar
Imports DDay.iCal
Imports Google.GData.Client
Imports Google.GData.Extensions
Imports DDay.iCal.Serialization.iCalendar

Namespace Support
    Partial Public Class Notification


        Private Function TaskReminder(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long, currentUserName As String, isClientVendorLogin As Boolean, Value3 As String) As String
            Dim sSQL, sContent As String
            Dim dr As DataRowView
            Dim dtDue As Date
            Dim lProjectKey As Long
            Dim lTaskKey As Long
            Dim lUserAssigned As Long
            Dim sUserAssigned, sUserName, sUserAssignedNames, sBody, sProjectLink, sTaskAssignedUsersLink As String
            Dim iNotShow As Short

            If u.OverrideBlank(Value3, "NO") = "NO" Then iNotShow = 0 Else iNotShow = 1

            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey)
            d.AddParameter("@Value", lValue)
            d.AddParameter("@Value2", lValue2)
            d.AddParameter("@Value3", iNotShow)
            ' The dataset is read by position: table 0 holds the task rows, table 1 the assigned
            ' users and table 2 the to-do items. The stored procedure must keep that order.
            Dim myDataset As DataSet = d.ExecuteDataset("sptUserPreferenceTASKREMINDER")
            If Not d.Populated Then
                Return ""
            Else
                Dim projectsDv As DataView = myDataset.Tables(0).DefaultView
                Dim assignedUsersDv As DataView = myDataset.Tables(1).DefaultView
                Dim toDoItemsDv As DataView = myDataset.Tables(2).DefaultView

                Dim webSite As String
                sContent = ""
                ' Seeding dtDue with 1 Jan 1900 makes the first row open a section, unless that
                ' row's DueDate is exactly that date.
                dtDue = New Date(1900, 1, 1)

                ' Grouping only detects changes between adjacent rows. Sorting by DueDate keeps
                ' each date's rows together, but the sort ignores ProjectKey and TaskKey. If two
                ' projects interleave within one date, the same project header can appear twice in
                ' that section.
                projectsDv.Sort = "DueDate ASC"

                ' ToUpper makes the "LOCAL" test case-insensitive. Any other SiteID builds links
                ' from WebPublicSiteAddress.
                If SiteID.ToUpper = "LOCAL" Then
                    webSite = "http://localhost/WJAPP/default.aspx"
                Else
                    webSite = u.EndsWith(WebPublicSiteAddress, "/") & "platinum/default.aspx"
                End If

                ' Records whether a beginSection is still open. Each new date closes the previous
                ' section first, and the final one is closed after the loop, so beginSection and
                ' endSection stay paired. An empty view emits neither.
                Dim isBeginSectionCompleted = False


                For Each dr In projectsDv
                    If dtDue <> dr("DueDate") Then

                        If isBeginSectionCompleted Then
                            sContent = sContent & EmailBase.endSection()
                        End If

                        dtDue = dr("DueDate")
                        sContent = sContent & EmailBase.beginSection("Due: " & u.FormatDate(u.OverrideNull(dr("DueDate"), "&nbsp;"), s.Culture(CompanyKey)), "", 0, EmailBase.EmailTextSize.Medium)

                        isBeginSectionCompleted = True
                        ' Resetting to -1 forces a project header at the start of every date
                        ' group. For example, project 7 due on two dates gets a header under each
                        ' date.
                        lProjectKey = -1
                    End If

                    If lProjectKey <> u.OverrideNull(dr("ProjectKey"), 0) Then
                        lProjectKey = u.OverrideNull(dr("ProjectKey"), 0)
                        sProjectLink = webSite & "?aid=projects.dashboard.dash&k=" & lProjectKey
                        sContent = sContent & EmailBase.valueOnly("<a href=""" & sProjectLink & """>" & HttpUtility.HtmlEncode(u.OverrideNull(dr("FullProjectName"))) & "</a>", EmailBase.EmailTextColor.Bold, 3, EmailBase.EmailTextSize.Normal)
                        ' Resetting the task key after a project change makes the first task of
                        ' each project print, even if the same TaskKey appeared under the previous
                        ' project.
                        lTaskKey = -1
                    End If

                    If lTaskKey <> u.OverrideNull(dr("TaskKey"), 0) Then
                        lTaskKey = u.OverrideNull(dr("TaskKey"), 0)
                        ' The io value is a percent-encoded JSON object holding the TaskKey.
                        ' TaskKey 42 gives io=%7B%22TaskKey%22%3A42%7D.
                        sTaskAssignedUsersLink = webSite & "?aid=projects.schedule.edit2&k=" & lProjectKey & "&io=%7B%22TaskKey%22%3A" & lTaskKey & "%7D"

                        ' Client or vendor logins get the task name as plain encoded text, without
                        ' the schedule edit link.
                        If isClientVendorLogin = True Then
                            sContent = sContent & EmailBase.valueOnly(HttpUtility.HtmlEncode(u.OverrideNull(dr("FullTaskName"))), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                        Else
                            sContent = sContent & EmailBase.valueOnly("<a href=""" & sTaskAssignedUsersLink & """>" & HttpUtility.HtmlEncode(u.OverrideNull(dr("FullTaskName"))) & "</a>", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                        End If

                        ' The Description line is added only when the text is non-empty.
                        If u.OverrideNull(dr("Description")).Length > 0 Then
                            sContent = sContent & EmailBase.labelAndValue("Description", HttpUtility.HtmlEncode(u.OverrideNull(dr("Description"))), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                        End If

                        sContent = sContent & EmailBase.valueOnly(u.OverrideNull(dr("PercComp")) & "% Complete", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)

                        sUserAssigned = ""
                        sUserAssignedNames = HttpUtility.HtmlEncode(currentUserName) & " is not assigned to this task."
                        lUserAssigned = -1
                    End If

                    ' do the user stuff here
                    assignedUsersDv.RowFilter = "TaskKey = " & u.OverrideNull(dr("TaskKey"), 0)
                    ' The user filter above and the to-do block below run for every row, not only
                    ' when the task changes. A task spread over several rows repeats its Assigned
                    ' and Open To Do Items lines once per row.
                    sUserAssigned = ""
                    lUserAssigned = -1
                    sUserAssignedNames = HttpUtility.HtmlEncode(currentUserName) & " is not assigned to this task."
                    ' Only a change of UserKey from the previous row adds a name, so repeated keys
                    ' on adjacent rows are listed once. After the loop, the text is whatever the
                    ' last row set. No rows, or a last row with no positive UserKey or with a
                    ' repeated key, leaves the "not assigned" message.
                    For Each drUser As DataRowView In assignedUsersDv
                        If u.OverrideNull(drUser("UserKey"), 0) > 0 And lUserAssigned <> u.OverrideNull(drUser("UserKey"), 0) Then
                            lUserAssigned = u.OverrideNull(drUser("UserKey"), 0)
                            sUserName = HttpUtility.HtmlEncode(u.OverrideNull(drUser("FirstName")) & " " & u.OverrideNull(drUser("LastName")))
                            ' The first name sets both strings. Later names append with ", ", so
                            ' Ann then Bob gives "Ann, Bob".
                            If sUserAssigned.Length > 0 Then
                                sUserAssigned = sUserAssigned & ", " & sUserName
                                sUserAssignedNames = sUserAssigned
                            Else
                                sUserAssignedNames = sUserName
                                sUserAssigned = sUserAssigned & sUserName
                            End If
                        Else
                            sUserAssignedNames = HttpUtility.HtmlEncode(currentUserName) & " is not assigned to this task."
                        End If
                    Next
                    ' Names were HTML-encoded one by one as they were collected, so the joined
                    ' text is passed here without encoding it again.
                    sContent = sContent & EmailBase.labelAndValue("Assigned", sUserAssignedNames, False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)

                    toDoItemsDv.RowFilter = "TaskKey = " & lTaskKey
                    Dim htmlString As String = ""
                    ' Each Subject is encoded and wrapped in an li element. When the task has no
                    ' matching rows, the fixed "No open To Do's" text is used instead.
                    If toDoItemsDv.Count > 0 Then
                        For Each drToDo As DataRowView In toDoItemsDv
                            htmlString &= "<li>" & HttpUtility.HtmlEncode(u.OverrideNull(drToDo("Subject"))) & "</li>"
                        Next
                    Else
                        htmlString = "No open To Do's"
                    End If

                    sContent = sContent & EmailBase.labelAndValue("Open To Do Items", htmlString, False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)

                Next
                ' Closes the last open date section. When no rows were read, nothing is added and
                ' "" is returned.
                If isBeginSectionCompleted Then sContent = sContent & EmailBase.endSection()

                Return sContent
            End If

        End Function

        ''' <summary>
        ''' Reads a single table and orders it by ActivityDate, then project name, then task name.
        ''' Each date gets its own section. Project and Task label lines appear only when the key
        ''' changes and is positive. Each row with a Subject adds one to-do link.
        ''' </summary>
        Private Function ToDoReminder(ByRef lUserKey As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long, currentUserName As String, isClientVendorLogin As Boolean) As String
            Dim sSQL, sContent As String
            Dim dr As DataRowView
            Dim dtDue As Date
            Dim lProjectKey As Long
            Dim lTaskKey As Long
            Dim lActivityKey As Long
            Dim sUserAssigned, sToDoLink As String

            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey)
            d.AddParameter("@Value2", lValue2)
            Dim myDataset As DataSet = d.ExecuteDataset("sptUserPreferenceTODOREMINDER")
            If Not d.Populated Then
                Return ""
            Else
                Dim projectsDv As DataView = myDataset.Tables(0).DefaultView
                Dim webSite As String
                sContent = ""
                dtDue = New Date(1900, 1, 1)

                projectsDv.Sort = "ActivityDate ASC, FullProjectName ASC, FullTaskName ASC"

                If SiteID.ToUpper = "LOCAL" Then
                    webSite = "http://localhost/WJAPP/default.aspx"
                Else
                    webSite = u.EndsWith(WebPublicSiteAddress, "/") & "platinum/default.aspx"
                End If

                Dim isBeginSectionCompleted = False


                For Each dr In projectsDv
                    If dtDue <> dr("ActivityDate") Then

                        If isBeginSectionCompleted Then
                            sContent = sContent & EmailBase.endSection()
                        End If

                        ' A new date resets only lProjectKey. lTaskKey is reset only when a
                        ' positive project key prints a header. After a row whose ProjectKey is 0,
                        ' a repeated TaskKey in the next date group prints no Task line.
                        dtDue = dr("ActivityDate")
                        sContent = sContent & EmailBase.beginSection("Due: " & u.FormatDate(u.OverrideNull(dr("ActivityDate"), "&nbsp;"), s.Culture(CompanyKey)), "", 0, EmailBase.EmailTextSize.Medium)

                        isBeginSectionCompleted = True
                        lProjectKey = -1
                    End If

                    ' The test requires a key above 0, so rows whose ProjectKey comes out as 0 add
                    ' no Project line and leave lProjectKey unchanged.
                    If lProjectKey <> u.OverrideNull(dr("ProjectKey"), 0) And u.OverrideNull(dr("ProjectKey"), 0) > 0 Then
                        lProjectKey = u.OverrideNull(dr("ProjectKey"), 0)
                        sContent = sContent & EmailBase.labelAndValue("Project", HttpUtility.HtmlEncode(u.OverrideNull(dr("FullProjectName"))), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                        lTaskKey = -1
                    End If

                    ' The same rule applies to tasks. A TaskKey of 0 or less adds no Task line.
                    If lTaskKey <> u.OverrideNull(dr("TaskKey"), 0) And u.OverrideNull(dr("TaskKey"), 0) > 0 Then
                        lTaskKey = u.OverrideNull(dr("TaskKey"), 0)
                        sContent = sContent & EmailBase.labelAndValue("Task", HttpUtility.HtmlEncode(u.OverrideNull(dr("FullTaskName"))), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                    End If

                    ' Rows with an empty Subject add nothing to the output, though they can still
                    ' open a date section or a header above.
                    If u.OverrideNull(dr("Subject")).Length > 0 Then
                        lActivityKey = u.OverrideNull(dr("ActivityKey"), 0)
                        ' ActivityKey is used as the k value in the to-do edit link. When it comes
                        ' out as 0, the link carries k=0.
                        sToDoLink = webSite & "?aid=projects.todo.edit&k=" & lActivityKey
                        sContent = sContent & EmailBase.valueOnly("<a href=""" & sToDoLink & """>" & HttpUtility.HtmlEncode(u.OverrideNull(dr("Subject"))) & "</a>", EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal)
                    End If
                Next
                If isBeginSectionCompleted Then sContent = sContent & EmailBase.endSection()
                Return sContent
            End If

        End Function

        ''' <summary>
        ''' Writes one plain-text block per row: a title line of project number, project name, task
        ''' ID and task name, followed by indented figures. Returns "" when d.Populated is False or
        ''' the view is empty.
        ''' </summary>
        Private Function OVERBUDGETTASK(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String
            Dim dv As DataView
            Dim drv As DataRowView
            Dim sContents As String

            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey)
            d.AddParameter("@Value", lValue)
            d.AddParameter("@Value2", lValue2)
            dv = d.ExecuteDataView("sptUserPreferenceOVERBUDGETTASK")
            If Not d.Populated Then
                Return ""
            Else
                sContents = ""
                For Each drv In dv
                    sContents = sContents & u.OverrideNull(drv.Item("ProjectNumber")) & " - " & u.OverrideNull(drv.Item("ProjectName")) & " - " & u.OverrideNull(drv.Item("TaskID")) & " - " & u.OverrideNull(drv.Item("TaskName")) & vbNewLine
                    sContents = sContents & "  Budget Hours : " & u.OverrideNull(drv.Item("EstHours"), CDbl(0.0), 2) & vbNewLine
                    ' Budget Amount is EstLabor plus EstExpenses. Change Orders is ApprovedCOLabor
                    ' plus ApprovedCOExpense.
                    sContents = sContents & "  Budget Amount : " & u.FormatNumber(u.OverrideNull(drv.Item("EstLabor"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("EstExpenses"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    sContents = sContents & "  Change Orders : " & u.FormatNumber(u.OverrideNull(drv.Item("ApprovedCOLabor"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("ApprovedCOExpense"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    ' The Contingency line is printed only when the value is nonzero, but the
                    ' Difference below always includes Contingency.
                    If u.OverrideNull(drv.Item("Contingency"), CDbl(0.0), 2) <> 0 Then
                        sContents = sContents & "  Labor Contingency : " & u.FormatNumber(u.OverrideNull(drv.Item("Contingency"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    End If
                    sContents = sContents & "  Actual Hours : " & u.OverrideNull(drv.Item("ActualHours"), CDbl(0.0), 2) & vbNewLine
                    sContents = sContents & "  Actual Labor : " & u.FormatNumber(u.OverrideNull(drv.Item("ActualLabor")), s.Culture(CompanyKey), 2) & vbNewLine
                    ' Actual Expenses is the sum of receipts, miscellaneous costs and vouchers.
                    sContents = sContents & "  Actual Expenses : " & u.FormatNumber(u.OverrideNull(drv.Item("ExpReceiptAmt"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("MiscCostAmt"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("VoucherAmt"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    sContents = sContents & "  Open POs : " & u.FormatNumber(u.OverrideNull(drv.Item("OpenPOs"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    ' Difference is budget plus change orders plus contingency, minus actual
                    ' labor, actual expenses and open POs. Example: EstLabor 1000, EstExpenses
                    ' 200, ApprovedCOLabor 100 and Contingency 50 give 1350. ActualLabor 900,
                    ' receipts 100, misc 50 and open POs 400 give 1450. The result is -100.
                    sContents = sContents & "  Difference : " & u.FormatNumber(u.OverrideNull(drv.Item("EstLabor"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("EstExpenses"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("ApprovedCOLabor"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("ApprovedCOExpense"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("Contingency"), CDbl(0.0), 2) - (u.OverrideNull(drv.Item("ActualLabor"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("ExpReceiptAmt"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("MiscCostAmt"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("VoucherAmt"), CDbl(0.0), 2) + u.OverrideNull(drv.Item("OpenPOs"), CDbl(0.0), 2)), s.Culture(CompanyKey), 2) & vbNewLine
                    ' The currency note is added only when CurrencyID is not blank.
                    If u.OverrideBlank(drv.Item("CurrencyID"), "") <> "" Then
                        sContents = sContents & "  This project is in " & u.OverrideBlank(drv.Item("CurrencyID"), "") & vbNewLine
                    End If
                    ' A blank line separates one row's block from the next.
                    sContents = sContents & vbNewLine
                Next

                ' When the loop saw no rows, sContents is still empty and "" is returned.
                If Len(sContents) > 0 Then
                    Return sContents
                Else
                    Return ""
                End If
            End If

        End Function

        ''' <summary>
        ''' Uses the same layout as OVERBUDGETTASK, but keyed by ServiceCode and Description. Only
        ''' labor is compared here: Gross is the budget, and there are no expense, contingency or
        ''' open PO figures. Returns "" when d.Populated is False or no rows are read.
        ''' </summary>
        Private Function OVERBUDGETSERVICE(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String
            Dim dv As DataView
            Dim drv As DataRowView
            Dim sContents As String

            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey)
            d.AddParameter("@Value", lValue)
            d.AddParameter("@Value2", lValue2)
            dv = d.ExecuteDataView("sptUserPreferenceOVERBUDGETSERVICE")
            If Not d.Populated Then
                Return ""
            Else
                sContents = ""
                For Each drv In dv
                    sContents = sContents & u.OverrideNull(drv.Item("ProjectNumber")) & " - " & u.OverrideNull(drv.Item("ProjectName")) & " - " & u.OverrideNull(drv.Item("ServiceCode")) & " - " & u.OverrideNull(drv.Item("Description")) & vbNewLine
                    sContents = sContents & "  Budget Hours : " & u.OverrideNull(drv.Item("EstHours"), CDbl(0.0), 2) & vbNewLine
                    sContents = sContents & "  Budget Labor : " & u.FormatNumber(u.OverrideNull(drv.Item("Gross"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    sContents = sContents & "  Actual Hours : " & u.OverrideNull(drv.Item("ActualHours"), CDbl(0.0), 2) & vbNewLine
                    sContents = sContents & "  Actual Labor : " & u.FormatNumber(u.OverrideNull(drv.Item("ActualLabor")), s.Culture(CompanyKey), 2) & vbNewLine
                    ' Difference is Gross minus ActualLabor. A Gross of 5000 against ActualLabor
                    ' of 5600 prints -600.
                    sContents = sContents & "  Difference : " & u.FormatNumber(u.OverrideNull(drv.Item("Gross"), CDbl(0.0), 2) - u.OverrideNull(drv.Item("ActualLabor"), CDbl(0.0), 2), s.Culture(CompanyKey), 2) & vbNewLine
                    If u.OverrideBlank(drv.Item("CurrencyID"), "") <> "" Then
                        sContents = sContents & "  This project is in " & u.OverrideBlank(drv.Item("CurrencyID"), "") & vbNewLine
                    End If

                    sContents = sContents & vbNewLine
                Next

                If Len(sContents) > 0 Then
                    Return sContents
                Else
                    Return ""
                End If
            End If

        End Function

        ''' <summary>
        ''' Uses the same layout, keyed by ItemID and ItemName. Only expenses are compared, with
        ''' Gross as the expense budget and no hours or labor lines. Returns "" when d.Populated is
        ''' False or no rows are read.
        ''' </summary>
        Private Function OVERBUDGETITEM(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String
            Dim dv As DataView
            Dim drv As DataRowView
            Dim sContents As String
            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey)
            d.AddParameter("@Value", lValue)
            d.AddParameter("@Value2", lValue2)
            dv = d.ExecuteDataView("sptUserPreferenceOVERBUDGETITEM")
            If Not d.Populated Then
                Return ""
            Else
                sContents = ""
                For Each drv In dv
                    sContents = sContents & u.OverrideNull(drv.Item("ProjectNumber")) & " - " & u.OverrideNull(drv.Item("ProjectName")) & " - " & u.OverrideNull(drv.Item("ItemID")) & " - " & u.OverrideNull(drv.Item("ItemName")) & vbNewLine
                    sContents = sContents & "  Budget Expenses : " & u.FormatNumber(u.OverrideNull(drv.Item("Gross"), 0, 2), s.Culture(CompanyKey), 2) & vbNewLine
                    ' Actual Expenses here is MiscCostAmt plus VoucherAmt. No receipt amount is
                    ' added, unlike the task version.
                    sContents = sContents & "  Actual Expenses : " & u.FormatNumber(u.OverrideNull(drv.Item("MiscCostAmt"), 0, 2) + u.OverrideNull(drv.Item("VoucherAmt"), 0, 2), s.Culture(CompanyKey), 2) & vbNewLine
                    sContents = sContents & "  Open POs : " & u.FormatNumber(u.OverrideNull(drv.Item("OpenPOs"), 0, 2), s.Culture(CompanyKey), 2) & vbNewLine
                    ' Difference is Gross minus misc costs, vouchers and open POs. A Gross of 2000
                    ' against 300, 500 and 1500 prints -300.
                    sContents = sContents & "  Difference : " & u.FormatNumber(u.OverrideNull(drv.Item("Gross"), 0, 2) - (u.OverrideNull(drv.Item("MiscCostAmt"), 0, 2) + u.OverrideNull(drv.Item("VoucherAmt"), 0, 2) + u.OverrideNull(drv.Item("OpenPOs"), CDbl(0.0), 2)), s.Culture(CompanyKey), 2) & vbNewLine
                    If u.OverrideBlank(drv.Item("CurrencyID"), "") <> "" Then
                        sContents = sContents & "  This project is in " & u.OverrideBlank(drv.Item("CurrencyID"), "") & vbNewLine
                    End If
                    sContents = sContents & vbNewLine
                Next

                If Len(sContents) > 0 Then
                    Return sContents
                Else
                    Return ""
                End If
            End If

        End Function

    End Class
End Namespace

' Builds the HTML body of a daily "items to approve" email for one user, and the link for a review
' round step. DailyItemsToApproveEmail runs two stored procedures through d in a fixed order. The
' first loads the user's myNotifications settings. The second receives those settings as flags and
' returns one row of counts per item type. One line per enabled type with a positive count is then
' added between EmailBase section markers. GenerateURL is separate: it builds a roundReview.aspx
' link from a data row view and adds an encrypted token when the row says login is not required.
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Web.UI.WebControls
Imports WelneLio.Support

Imports PreMailer.Net
Imports com.TheSilentGroup.Fluorine

Namespace Support
    Partial Public Class Notification
#Region " Local Variables "

#End Region

        ''' <summary>
        ''' Returns the email HTML fragment, or an empty string when the counts query returns
        ''' nothing or every shown count is zero. Only lUserKey is read from the parameters, and it
        ''' feeds both stored procedures. The result is the concatenation of a section opener, a
        ''' spacer, a link line and zero or more item lines, followed by endSection.
        ''' </summary>
        Private Function DailyItemsToApproveEmail(ByRef lUserKey As Long, ByRef CompanyKey As Long, Value1 As Long, Value2 As Long) As String
            Dim ReturnString As String = ""

            Dim dt As DataTable
            Dim ItemSetting As ASObject
            Dim ItemsToApprove As ASObject

            Dim ItemsToApproveCntr As Integer
            Dim eLabel As String
            Dim eURL As String

            Dim AppPath As String
            ' The SiteID test is case-insensitive, so "local", "Local" and "LOCALHOST" all pick
            ' the fixed local path. Any other value builds the link from WebPublicSiteAddress plus
            ' "platinum/default.aspx".
            If SiteID.ToUpper = "LOCAL" Or SiteID.ToUpper = "LOCALHOST" Then
                AppPath = "http://localhost/WJAPP/default.aspx"
            Else
                AppPath = u.EndsWith(WebPublicSiteAddress, "/") & "platinum/default.aspx"
            End If

            ' Parameters on d are cleared first, so parameters left over from an earlier call on d
            ' don't reach sptAppSessionGetUserSettings; this call receives only @UserKey and
            ' @GroupID.
            d.RemoveParameters()
            d.AddParameter("@UserKey", lUserKey, 0, 0)
            d.AddParameter("@GroupID", "myNotifications", 0, 0)
            dt = d.ExecuteDataTable("sptAppSessionGetUserSettings")

            ItemSetting = New ASObject
            ' When the settings query is not populated, ItemSetting stays an empty ASObject. The
            ' later lookups of Noti* keys then see no stored value for any type.
            If d.Populated Then
                For Each dr As DataRow In dt.Rows
                    ' Each row is stored under its SessionID in one of three ways. A value
                    ' containing a comma, such as "1,3", is kept as the raw column value even
                    ' though it would fail IsNumeric. A numeric value such as "1" goes through
                    ' u.OverrideNull with 0.0 and 2. Anything else is stored raw.
                    If u.OverrideNull(dr.Item("Value")).Contains(",") Then
                        ItemSetting(dr.Item("SessionID")) = dr.Item("Value")
                    Else
                        If (IsNumeric(u.OverrideNull(dr.Item("Value")))) Then
                            ItemSetting(dr.Item("SessionID")) = u.OverrideNull(dr.Item("Value"), 0.0, 2)
                        Else
                            ItemSetting(dr.Item("SessionID")) = dr.Item("Value")
                        End If
                    End If
                Next
            End If

            ' The parameters are cleared again before the counts query, because the @UserKey and
            ' @GroupID added above are still attached to d.
            d.RemoveParameters()


            d.AddParameter("@UserKey", lUserKey, 0, 0)
            ' Each flag comes from the matching Noti* setting through u.OverrideBlank with 1 and
            ' "". These same expressions are repeated below to decide which lines are shown, so a
            ' setting key changed here must also change in its display block. @Quote, @Forecast
            ' and @CountOnly are always sent as 0.
            d.AddParameter("@Timesheet", u.OverrideBlank(ItemSetting.Item("NotiTimeSheets"), 1, ""), 0, 0)
            d.AddParameter("@ExpenseReport", u.OverrideBlank(ItemSetting.Item("NotiExpenseReports"), 1, ""), 0, 0)
            d.AddParameter("@BackupApprovals", u.OverrideBlank(ItemSetting.Item("NotiBackupApprovals"), 1, ""), 0, 0)
            d.AddParameter("@PO", u.OverrideBlank(ItemSetting.Item("NotiPurchaseOrders"), 1, ""), 0, 0)
            d.AddParameter("@IO", u.OverrideBlank(ItemSetting.Item("NotiInsertionOrders"), 1, ""), 0, 0)
            d.AddParameter("@BO", u.OverrideBlank(ItemSetting.Item("NotiBroadcastOrders"), 1, ""), 0, 0)
            d.AddParameter("@Quote", 0, 0, 0)
            d.AddParameter("@Voucher", u.OverrideBlank(ItemSetting.Item("NotiVendorInvoices"), 1, ""), 0, 0)
            d.AddParameter("@CreditCard", u.OverrideBlank(ItemSetting.Item("NotiCreditCC"), 1, ""), 0, 0)
            d.AddParameter("@Invoice", u.OverrideBlank(ItemSetting.Item("NotiClientInvoices"), 1, ""), 0, 0)
            d.AddParameter("@Estimate", u.OverrideBlank(ItemSetting.Item("NotiEstimates"), 1, ""), 0, 0)
            d.AddParameter("@ProjectRequest", u.OverrideBlank(ItemSetting.Item("NotiProjectRequests"), 1, ""), 0, 0)
            d.AddParameter("@BWReview", u.OverrideBlank(ItemSetting.Item("NotiBillingToReview"), 1, ""), 0, 0)
            d.AddParameter("@BWApprove", u.OverrideBlank(ItemSetting.Item("NotiBillingToApprove"), 1, ""), 0, 0)
            d.AddParameter("@MyCal", u.OverrideBlank(ItemSetting.Item("NotiMyMeetings"), 1, ""), 0, 0)
            d.AddParameter("@OtherCal", u.OverrideBlank(ItemSetting.Item("NotiOthersMeetings"), 1, ""), 0, 0)
            d.AddParameter("@Deliverable", u.OverrideBlank(ItemSetting.Item("NotiDeliverables"), 1, ""), 0, 0)
            d.AddParameter("@Forecast", 0, 0, 0)
            d.AddParameter("@ChangeRequest", u.OverrideBlank(ItemSetting.Item("NotiChanges"), 1, ""), 0, 0)
            d.AddParameter("@CountOnly", 0, 0, 0)
            ' The single returned row becomes an ASObject keyed by column name. The display blocks
            ' read these columns: Timesheet, ExpenseReport, BackupTimeCount, PO, IO, BO, Voucher,
            ' CreditCard, Invoice, Estimate, ProjectRequest, BWReview, BWApprove, MyCal,
            ' Deliverable and ChangeRequest.
            ItemsToApprove = u.getASObjectFromDataRow(d.ExecuteDataRow("sptUserPreferenceITEMSTOAPPROVE"))

            ' Checking d.Populated here tests the counts call, not the settings call. An empty
            ' result ends the method before any HTML is built.
            If Not d.Populated Then
                Return ""
            Else
                ' ItemsToApproveCntr adds up only the counts that are actually displayed. It alone
                ' decides at the end whether the built HTML is returned, so the header and link
                ' never go out by themselves.
                ItemsToApproveCntr = 0

                eLabel = AppPath
                ' The section is opened before any item line and closed by endSection after the
                ' last block. This keeps the markup paired whatever subset of lines is appended.
                ReturnString &= EmailBase.beginSection("", "", 0, EmailBase.EmailTextSize.Medium, True)
                ReturnString &= EmailBase.spacing(3)
                ' The link text is fixed, and its target is the AppPath chosen above.
                ReturnString &= EmailBase.valueOnly("<a href=""" & eLabel & """> Click here to open platinum</a>", EmailBase.EmailTextColor.Bold, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)


                'Time Sheets to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiTimeSheets"), 1, "") = 1 Then
                    ' Every block below follows this two-step test. The type's setting, read
                    ' through u.OverrideBlank with 1, must equal 1, and its count, read through
                    ' u.OverrideBlank with 0, must be above 0. Only then is the count added and a
                    ' labelled line appended. Example: settings all 1 with Timesheet 4 and
                    ' ExpenseReport 0 gives a counter of 4 and a time sheet line only.
                    If u.OverrideBlank(ItemsToApprove.Item("Timesheet"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("Timesheet")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Time Sheets: " & ItemsToApprove.Item("Timesheet"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'Expense Reports to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiExpenseReports"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("ExpenseReport"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("ExpenseReport")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Expense Reports: " & ItemsToApprove.Item("ExpenseReport"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If


                'Backup to Approve time sheets
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiBackupApprovals"), 1, "") = 1 Then
                    ' This block is gated by the NotiBackupApprovals setting, but it reads the
                    ' BackupTimeCount column. The column name differs from the @BackupApprovals
                    ' parameter name.
                    If u.OverrideBlank(ItemsToApprove.Item("BackupTimeCount"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("BackupTimeCount")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Backup Time Sheets: " & ItemsToApprove.Item("BackupTimeCount"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If


                'PO to Approve 
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiPurchaseOrders"), 1, "") = 1 Then
                    ' The PO, IO and BO columns match the short parameter names @PO, @IO and @BO
                    ' rather than their display labels.
                    If u.OverrideBlank(ItemsToApprove.Item("PO"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("PO")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Purchase Orders: " & ItemsToApprove.Item("PO"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'Insertion Orders to Approve 
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiInsertionOrders"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("IO"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("IO")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Insertion Orders: " & ItemsToApprove.Item("IO"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If
                'Broadcast Orders to Approve 
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiBroadcastOrders"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("BO"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("BO")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Broadcast Orders: " & ItemsToApprove.Item("BO"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If

                End If

                'Voucher to Approve 
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiVendorInvoices"), 1, "") = 1 Then
                    ' The Voucher column is shown with the label "Vendor Invoices" and is gated by
                    ' the NotiVendorInvoices setting.
                    If u.OverrideBlank(ItemsToApprove.Item("Voucher"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("Voucher")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Vendor Invoices: " & ItemsToApprove.Item("Voucher"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If
                'Credit Card to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiCreditCC"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("CreditCard"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("CreditCard")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Credit Card Charges: " & ItemsToApprove.Item("CreditCard"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'Invoice to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiClientInvoices"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("Invoice"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("Invoice")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Client Invoices: " & ItemsToApprove.Item("Invoice"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If
                'Estimate to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiEstimates"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("Estimate"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("Estimate")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Estimates: " & ItemsToApprove.Item("Estimate"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If
                'ProjectRequest to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiProjectRequests"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("ProjectRequest"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("ProjectRequest")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Project Requests: " & ItemsToApprove.Item("ProjectRequest"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'BW to Review
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiBillingToReview"), 1, "") = 1 Then
                    ' Billing worksheets use two separate settings and columns. BWReview and
                    ' BWApprove each get their own line and are counted independently.
                    If u.OverrideBlank(ItemsToApprove.Item("BWReview"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("BWReview")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Billing Worksheets to Review: " & ItemsToApprove.Item("BWReview"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'BW to Approve
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiBillingToApprove"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("BWApprove"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("BWApprove")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Billing Worksheets to Approve: " & ItemsToApprove.Item("BWApprove"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If


                'My Calendar Events
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiMyMeetings"), 1, "") = 1 Then
                    ' Only the MyCal count produces a meetings line, labelled as meetings to
                    ' approve, and it is gated by NotiMyMeetings.
                    If u.OverrideBlank(ItemsToApprove.Item("MyCal"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("MyCal")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Meetings to Approve: " & ItemsToApprove.Item("MyCal"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                'Deliverables
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiDeliverables"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("Deliverable"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("Deliverable")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Deliverables: " & ItemsToApprove.Item("Deliverable"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If
                'Change Requests to Approve 
                '*************************************************************************
                If u.OverrideBlank(ItemSetting.Item("NotiChanges"), 1, "") = 1 Then
                    If u.OverrideBlank(ItemsToApprove.Item("ChangeRequest"), 0, "") > 0 Then
                        ItemsToApproveCntr += ItemsToApprove.Item("ChangeRequest")
                        ReturnString &= EmailBase.spacing(3)
                        ReturnString &= EmailBase.valueOnly("Change Requests: " & ItemsToApprove.Item("ChangeRequest"), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                    End If
                End If

                ' endSection is appended before the counter check, so a returned string always
                ' ends the section it began.
                ReturnString &= EmailBase.endSection
                ' Example: if every enabled type reports 0, or every setting is turned off, the
                ' counter stays 0. An empty string is then returned even though the header and
                ' link were already built.
                If ItemsToApproveCntr > 0 Then
                    Return ReturnString
                Else
                    Return ""
                End If
            End If

        End Function

        Public Function GenerateURL(ByVal dr As DataRowView) As String


            Dim functions As New Functions()
            Dim sAddedParam As String = ""
            ' The token is added only when LoginRequired, read through u.OverrideBlank with 0,
            ' equals 0. It comes from u.getEncryptedAuthToken with the assigned user key, the
            ' company key and 5, and becomes the "a" parameter.
            If u.OverrideBlank(dr.Item("LoginRequired"), 0, "") = 0 Then
                sAddedParam = "a=" & u.getEncryptedAuthToken(u.OverrideBlank(dr.Item("AssignedUserKey"), 0, ""), u.OverrideBlank(dr.Item("CompanyKey"), 0, ""), 5, "")
            End If
            ' The round and step keys are placed in the query string given to u.BuildLink. "&" and
            ' sAddedParam are appended after BuildLink returns. When login is required,
            ' sAddedParam is empty and the link ends with "&".
            Dim sURL = u.BuildLink(u.EndsWith(WebPublicSiteAddress, "/") & "reviews/roundReview.aspx", "reviewRoundKey=" & dr.Item("ReviewRoundKey") & "&stepKey=" & dr.Item("ApprovalStepKey"), False) & "&" & sAddedParam

            If (sURL.StartsWith("http://") Or sURL.StartsWith("https://")) = False Then
                sURL = "http://" & sURL
            End If
            Return sURL
        End Function


    End Class
End Namespace

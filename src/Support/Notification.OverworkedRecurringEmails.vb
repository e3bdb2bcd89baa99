' Builds the bodies of two kinds of notification email and sends one of them. OVERWORKEDALLOCATED
' turns the rows of sptUserPreferenceOVERWORKED into a formatted block: one section per project, a
' task heading whenever the task changes, and per user the allocated hours, actual hours and their
' difference. SendRecurringTransactionEmail reads one recurring transaction, writes a plain-text
' summary chosen by entity type, optionally adds a link to Today Accounting, and sends the result
' through SMTP using the class's shared server settings. Both methods work through the shared
' data-access object d. Each call on d clears its parameters, adds new ones, then executes.
Imports WelneLio.Framework
Imports System.Web.UI.WebControls

Namespace Support
Partial Public Class Notification

    ''' <summary>
    ''' Groups rows by comparing each one with the row before it, so the procedure must return rows
    ''' ordered by project and then by task. A project key that comes back after a different project
    ''' opens a second section. lUserKey and lValue are passed by reference but are not assigned
    ''' here.
    ''' </summary>
    Private Function OVERWORKEDALLOCATED(ByRef lUserKey As Long, ByRef lValue As Long, ByVal lValue2 As Long, ByVal CompanyKey As Long) As String
        OVERWORKEDALLOCATED = ""
        ' Starting at 0 makes the first row open a section unless its ProjectKey is itself 0.
        Dim lCurrentProject As Long = 0
        Dim lCurrentTask As Long = 0
        Dim lSummaryTask As Long = 0

        ' d is shared, so parameters left from an earlier call must be cleared before these are
        ' added.
        d.RemoveParameters()
        d.AddParameter("@UserKey", lUserKey, 0, 0)
        d.AddParameter("@Value", lValue, 0, 0)
        d.AddParameter("@Value2", lValue2, 0, 0)
        Dim dvUser As DataView = d.ExecuteDataView("sptUserPreferenceOVERWORKED")
        ' With no rows the result stays an empty string, and no section tags are written.
        If Not (d.Populated) Then Exit Function

        OVERWORKEDALLOCATED = ""
        Dim bProjects As Boolean = False
        For Each drowUser As DataRowView In dvUser
            If lCurrentProject <> drowUser("ProjectKey") Then
                ' A project's section is closed when the next project starts or after the last row. bProjects keeps
                ' the first project from closing a section that was never opened.
                If bProjects Then OVERWORKEDALLOCATED += EmailBase.endSection()
                OVERWORKEDALLOCATED += EmailBase.beginSection(drowUser("ProjectNumber") & " " & drowUser("ProjectName"), "", 0, EmailBase.EmailTextSize.Medium, True)
                bProjects = True
                lCurrentProject = drowUser("ProjectKey")
            End If
            ' A task heading is written only when TaskKey differs from the previous row's. The
            ' check does not look at whether the project changed.
            If lCurrentTask <> drowUser("TaskKey") Then
                lCurrentTask = drowUser("TaskKey")
                ' With a summary task the heading reads "FullTaskName/SummaryTaskName", for
                ' example "Design/Phase 1". Otherwise only the task name is shown.
                If drowUser("SummaryTaskKey") > 0 Then
                    OVERWORKEDALLOCATED += EmailBase.valueOnly(drowUser("FullTaskName") & "/" & drowUser("SummaryTaskName"), EmailBase.EmailTextColor.Bold, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                Else
                    OVERWORKEDALLOCATED += EmailBase.valueOnly(drowUser("FullTaskName"), EmailBase.EmailTextColor.Bold, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
                End If
            End If
            OVERWORKEDALLOCATED += EmailBase.valueOnly(u.OverrideNull(drowUser("UserName")), EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
            ' The Service line appears only when ServiceCode is non-blank, and it shows
            ' Description rather than the code.
            If u.OverrideBlank(drowUser("ServiceCode"), "").Length > 0 Then
                OVERWORKEDALLOCATED += EmailBase.labelAndValue("Service", u.OverrideNull(drowUser("Description")), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
            End If
            OVERWORKEDALLOCATED += EmailBase.labelAndValue("Allocated Hours", u.OverrideNull(drowUser("AllocatedHours"), 0.0, 2), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
            OVERWORKEDALLOCATED += EmailBase.labelAndValue("Actual Hours", u.OverrideNull(drowUser("ActualHours"), 0.0, 2), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
            ' Difference is allocated minus actual, so an overworked user gets a negative value.
            ' For example, 10.00 allocated and 12.50 actual gives -2.50, formatted in the
            ' company's culture to 2 decimals.
            OVERWORKEDALLOCATED += EmailBase.labelAndValue("Difference", u.FormatNumber((u.OverrideNull(drowUser("AllocatedHours"), 0.0, 2)) - (u.OverrideNull(drowUser("ActualHours"), 0.0, 2)), s.Culture(CompanyKey), 2), False, EmailBase.EmailTextColor.Muted, EmailBase.EmailTextColor.Normal, 3, EmailBase.EmailTextSize.Normal, False, HorizontalAlign.Left)
        Next
        ' Closes the section for the last project, because no later project change is left to
        ' close it.
        If bProjects Then OVERWORKEDALLOCATED += EmailBase.endSection()
    End Function
    ''' <summary>
    ''' remindOption is compared exactly with "Automatically Create" and "Show Reminder". Any other
    ''' value gets the "ready to be generated" wording and no link. userKey is used only for the
    ''' rights check under "Show Reminder".
    ''' </summary>
    Private Sub SendRecurringTransactionEmail(ByVal lCompanyKey As Long, ByVal sEmail As String, ByVal sEntity As String, ByVal lEntityKey As Long, ByVal remindOption As String, Optional ByVal userKey As Long = 0)
        Dim sBody As String = String.Empty
        Dim sStatus As String
        Dim sSubject As String
        Dim dvGet As DataView
        Dim oSMTP As SMTP
        Dim n As Double
        Dim RightValue As Int16
        Dim URL As String
        Dim targetURL As String
        ' The company culture is looked up once and reused for every amount in the body.
        Dim CompanyCulture = s.Culture(lCompanyKey)

        d.RemoveParameters()
        d.AddParameter("@Entity", sEntity, 0, 0)
        d.AddParameter("@EntityKey", lEntityKey, 0, 0)
        dvGet = d.ExecuteDataView("sptRecurTranGetNotifyInfo")
        ' If the procedure finds nothing for this entity, no email is sent.
        If d.Populated = 0 Then Exit Sub

        If remindOption = "Automatically Create" Then
            sSubject = "The following transaction has been created from a recurring transaction"
            sStatus = " has been generated"
        Else
            sSubject = "The following transaction is ready to be generated"
            sStatus = " is ready to be generated"
        End If

        ' Only the first row of dvGet is read. An entity string not listed here leaves sBody
        ' empty, so the mail still goes out with just the subject, plus the link if one is added.
        Select Case sEntity
            Case "INVOICE" 'Client Invoice
                sBody = vbCrLf
                sBody += "The following client invoice" & sStatus & vbCrLf
                sBody += "Invoice #: " & u.OverrideNull(dvGet(0).Item("InvoiceNumber")) & vbCrLf
                sBody += "Client: " & u.OverrideNull(dvGet(0).Item("ClientName")) & vbCrLf
                ' Every amount is formatted with the company culture to 2 decimals.
                n = u.OverrideNull(dvGet(0).Item("BilledAmount"), 0.0, 2)
                sBody += "Billed Amount: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "VOUCHER" 'Vendor Invoice
                sBody = vbCrLf
                sBody += "The following vendor invoice" & sStatus & vbCrLf
                sBody += "Invoice #: " & u.OverrideNull(dvGet(0).Item("InvoiceNumber")) & vbCrLf
                sBody += "Vendor: " & u.OverrideNull(dvGet(0).Item("VendorName")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("VoucherTotal"), 0.0, 2)
                sBody += "Amount: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "CREDITCARD" 'Credit Card
                sBody = vbCrLf
                sBody += "The following credit card charge" & sStatus & vbCrLf
                sBody += "Reference #: " & u.OverrideNull(dvGet(0).Item("InvoiceNumber")) & vbCrLf
                sBody += "Vendor: " & u.OverrideNull(dvGet(0).Item("VendorName")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("VoucherTotal"), 0.0, 2)
                sBody += "Amount: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "GENJRNL" 'Journal Entry
                sBody = vbCrLf
                sBody += "The following journal entry" & sStatus & vbCrLf
                sBody += "Journal #: " & u.OverrideNull(dvGet(0).Item("JournalNumber")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("DebitTotal"), 0.0, 2)
                sBody += "Debits: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("CreditTotal"), 0.0, 2)
                sBody += "Credits: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "PAYMENT" 'Vendor Payment
                sBody = vbCrLf
                sBody += "The following payment" & sStatus & vbCrLf
                sBody += "Vendor: " & u.OverrideNull(dvGet(0).Item("VendorName")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("PaymentAmount"), 0.0, 2)
                sBody += "Payment Amount: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "RECEIPT" 'Client Receipt
                sBody = vbCrLf
                sBody += "The following receipt" & sStatus & vbCrLf
                sBody += "Reference #: " & u.OverrideNull(dvGet(0).Item("ReferenceNumber")) & vbCrLf
                sBody += "Client: " & u.OverrideNull(dvGet(0).Item("ClientName")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("CheckAmount"), 0.0, 2)
                sBody += "Check Amount: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
            Case "MISCCOST"
                sBody = vbCrLf
                sBody += "The following misc cost" & sStatus & vbCrLf
                sBody += "Project Number: " & u.OverrideNull(dvGet(0).Item("ProjectNumber")) & vbCrLf
                sBody += "Expense Date: " & u.OverrideNull(dvGet(0).Item("ExpenseDate")) & vbCrLf
                n = u.OverrideNull(dvGet(0).Item("TotalCost"), 0.0, 2)
                sBody += "Total Cost: " & u.FormatNumber(n, CompanyCulture, 2) & vbCrLf
        End Select

        If remindOption = "Show Reminder" Then
            d.RemoveParameters()
            d.AddParameter("UserKey", userKey, 0, 0)
            d.AddParameter("RightID", "menu_todayAccounting", 0, 0)
            ' The decision below rests on d.ReturnValue equal to 1, not on the scalar stored in
            ' RightValue.
            RightValue = d.ExecScalar("sptRightAssignedGet")

            If d.ReturnValue = 1 Then
                ' When SiteID is "LOCAL" in any letter case, the link points to the local
                ' application path. Otherwise it is built from WebPublicSiteAddress plus
                ' "platinum/".
                If SiteID.ToUpper() = "LOCAL" Then
                    targetURL = "http://localhost/WJAPP/"
                Else
                    targetURL = u.EndsWith(WebPublicSiteAddress, "/") & "platinum/"
                End If
                sBody += "<br>Click here to view Today Accounting:<br>"
                ' The resulting link reads, for example, ".../platinum/?aid=today.accounting". It
                ' is appended as an anchor whose text is the URL itself.
                URL = targetURL & "?aid=today.accounting"
                sBody = sBody & "<a href=""" & URL & """>" & URL & "</a>"
            End If
        End If


        'build the email
        oSMTP = New SMTP(s.SystemEmail(lCompanyKey, "do-not-reply@mailer.example"), s.ForceSystemAsFrom(lCompanyKey), nonSSOPrefix, TMSettings)
        ' The SMTP object is handed this class's data-access object, so the same d serves the
        ' send.
        oSMTP.d = d
        With oSMTP
            .Subject = sSubject
            .Body = sBody
            .AddTo(sEmail, "")
            .SMTPServer = SMTPServer
            .SMTPPassword = SMTPPassword
            .SMTPUserID = SMTPUserID
            .SMTPAuthMethod = SMTPAuthMethod
            .SMTPPort = SMTPPort
            .SMTPSSL = SMTPSSL
            .From = s.SystemEmail(lCompanyKey, "do-not-reply@mailer.example")
            ' The company key and the "dailyEmails" tag go to SendMail together with the message
            ' fields set above.
            .SendMail(lCompanyKey, "dailyEmails")
        End With

    End Sub
End Class
End Namespace

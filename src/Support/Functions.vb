' Gathers shared helpers for the web application: lookups that turn a key into a name, row or
' address, validators that turn a typed ID into a key, markup resolution, action logging, link and
' short-URL handling, HTML and script snippets, and time zone conversion. Most database calls go
' through the one DAL held in field d. Each starts with RemoveParameters so that the previous
' call's parameters are not sent again, then adds its own parameters, runs a stored procedure and
' reads the row, view, return value or Populated flag. Several name and row lookups build a
' private DAL and leave d untouched. Methods call one another on the same d, so a nested call such
' as GetProjectRow or ValidItem resets d's parameters before the caller adds its own.
Imports WelneLio.Support

Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Framework
Imports System.Web
Imports System.Web.UI.WebControls

Namespace Support
Partial Public Class Functions
    ''' <summary>
    ''' Shared data access object for nearly every method here; it carries parameter state and the
    ''' last call's ReturnValue and Populated flag between the add, execute and read steps, so those
    ''' steps must run back to back on it.
    ''' </summary>
    Public d As New DAL
    ''' <summary>
    ''' Helper instance used for null and blank fallbacks, link building, drop-down HTML, encryption
    ''' and app settings.
    ''' </summary>
    Public u As New Utilities
    ''' <summary>
    ''' Keeps the DAL created by the field initializer.
    ''' </summary>
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Replaces the default DAL with one built from the given connection string.
    ''' </summary>
    Public Sub New(ByVal sConn As String)
        d = New DAL(sConn)
    End Sub
    ''' <summary>
    ''' Shares a caller's DAL, so this object and the caller see the same parameters and return
    ''' values; Dispose here will also clean up that shared DAL.
    ''' </summary>
    Public Sub New(ByVal d As DAL)
        Me.d = d
    End Sub
    ''' <summary>
    ''' Releases d through CleanUp; call it once the instance is no longer needed, and not while
    ''' another owner of a shared DAL still uses it.
    ''' </summary>
    Public Sub Dispose()
        d.CleanUp()
    End Sub
    Public Enum ProjectRollupTranType
        All = -1
        Labor = 1
        MiscCost = 2
        ExpenseReceipt = 3
        Voucher = 4
        PurchaseOrder = 5
        Billing = 6
    End Enum
    ''' <summary>
    ''' Decides whether an event counts for the user from its level (1 public, 2 shared, 3 private),
    ''' visibility (1 means visible to all) and the user's attendee and assignment flags. For
    ''' example, level 2, visibility 1, Attendee 0, IsAssigned 1 gives True in the calendar view but
    ''' False outside it. Level 3 with visibility 1 in the calendar view is True whatever the flags.
    ''' IsAssigned is read only for level 2, visibility 1, in the calendar view. Any level other
    ''' than 1, 2 or 3 gives False.
    ''' </summary>
    Public Function IsAttendee(ByVal EventLevel As Short, ByVal Visibility As Short, ByVal IsAssigned As Short, ByVal Attendee As Short, Optional ByVal CalendarView As Boolean = True) As Boolean
        IsAttendee = False

        ' A public event counts only when the user is an attendee; assignment plays no part here.
        If EventLevel = 1 Then
            'public event
            If Attendee = 1 Then
                IsAttendee = True
            End If
        ElseIf EventLevel = 2 Then
            'shared
            If Visibility = 1 Then
                'visible to all
                If CalendarView Then
                    'in the calendar show visible events to all users (this will then get filtered with the visible to assigned users)
                    If Attendee = 1 Or IsAssigned = 1 Then
                        'if not assigned (Attendee = 0) then the assigned flag will need to be checked to determine if this person is assigned to the project tied to the event
                        IsAttendee = True
                    End If
                Else
                    'just return the attendee status if not in the calendar screen
                    If Attendee = 1 Then
                        'only return visible events if the user is an attendee
                        IsAttendee = True
                    Else
                        IsAttendee = False
                    End If
                End If
            Else
                'visible to assigned users
                If Attendee = 1 Then
                    'if not assigned (IsAssigned = 0) then if invited (Attendee = 1) the person will need to be checked to determine if this person is a attendee of the event
                    IsAttendee = True
                End If
            End If
        ElseIf EventLevel = 3 Then
            'private
            If Visibility = 1 Then
                'visible to all
                If CalendarView Then
                    'in the calendar show visible events to all users (this will then get filtered with the visible to assigned users)
                    IsAttendee = True   'no other need to check the rights
                Else
                    'just return the attendee status if not in the calendar screen
                    If Attendee = 1 Then
                        'only return visible events if the user is an attendee
                        IsAttendee = True
                    Else
                        IsAttendee = False
                    End If
                End If
            Else
                'visible to assigned users
                If Attendee = 1 Then
                    IsAttendee = True
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Renders the links attached to an entity as an HTML table, one row per link, with a view icon
    ''' and a name cell chosen by link type. When EditLinks is given, each row also starts with a
    ''' delete icon pointing back at the current page with EditLinks and the row's LinkKey in the
    ''' query string. Theme picks the icon folder and CSS names the cell class. When the procedure
    ''' returns no rows, the result is an empty string, not an empty table.
    ''' </summary>
    Public Function GetLinks(ByVal Entity As String, ByVal EntityKey As Long, ByVal Theme As Long, Optional ByVal EditLinks As String = "", Optional ByVal CSS As String = "formlabel") As String
        Dim sb As New Text.StringBuilder
        Dim sCurrentURL As String

        ' Clears parameters left on the shared DAL by any earlier call before the entity filters
        ' are added.
        d.RemoveParameters()
        d.AddParameter("@AssociatedEntity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        Dim dv As DataView = d.ExecuteDataView("sptLinkGetEntityLinks")

        ' The current page path is needed only to build delete links, so it is read from the
        ' request only in edit mode; this needs a live HttpContext.
        If EditLinks.Length > 0 Then
            sCurrentURL = HttpContext.Current.Request.Url.AbsolutePath
        End If
        ' Populated gates the whole table, so an entity with no links emits no markup at all.
        If d.Populated Then
            sb.Append("<table cellpadding=0 cellspacing=0 border=0 width=""100%"">")
            For Each dvr As DataRowView In dv
                sb.Append("<tr>")
                If EditLinks.Length > 0 Then
                    ' The delete link carries the LinkKey on top of the caller's EditLinks query,
                    ' so the page handling the request can tell which link to remove.
                    sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""" & u.BuildLink(sCurrentURL, EditLinks & "&LinkKey=" & dvr("LinkKey"), False) & """><img src=""../images/" & Theme.ToString & "/icon_delete.gif"" border=0 align=absmiddle></a></td>")
                End If
                ' A null Type is passed to OverrideNull with 4, which matches none of the cases,
                ' so such a row gets no view or name cell, only the optional delete cell.
                Select Case u.OverrideNull(dvr("Type"), 4)
                    Case 1 'File Link
                        ' File links go through the download page by FileKey rather than pointing
                        ' at the file directly.
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a target='_blank' href=""" & u.BuildLink("../da/file_download.aspx", "FileKey=" & dvr("FileKey"), False) & """><img src=""../images/" & Theme.ToString & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        ' Names are HTML-encoded before going into the cell, so stored text cannot
                        ' inject markup.
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(u.OverrideNull(dvr("FileName"))) & "</td>")
                    Case 2 'URL Link
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""")
                        sb.Append(HttpUtility.HtmlEncode(LinkHref(u.OverrideNull(dvr("URL")))) & """ target='_blank'><img src=""../images/" & Theme & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(u.OverrideNull(dvr("URLName"))) & "</td>")
                    Case 3 'Form Link
                        ' Form links need both FormKey and FormDefKey to open the form detail
                        ' page.
                        sb.Append("<td class=""" & CSS & """ width=""1%""><a href=""" & u.BuildLink("../forms/form_detail.aspx", "FormKey=" & dvr("FormKey") & "&FormDefKey=" & dvr("FormDefKey"), False) & """ target=_blank" & "><img src=""../images/" & Theme.ToString & "/icon_view.gif"" border=0 align=absmiddle></a></td>")
                        sb.Append("<td class=""" & CSS & """ width=""100%"">" & HttpUtility.HtmlEncode(u.OverrideNull(dvr("Subject"))) & "</td>")
                End Select
                sb.Append("</tr>")
            Next
            sb.Append("</table>")
        End If

        ' The view is disposed on every path, including when it had no rows.
        dv.Dispose()
        dv = Nothing

        GetLinks = sb.ToString
    End Function
    Private Function LinkHref(ByVal url As String) As String
        Dim target As Uri = Nothing
        ' Uri.Scheme comes back in lower case, so lower-case comparisons catch any casing of the
        ' blocked schemes. AndAlso stops evaluation once a test fails, so target is read only
        ' after TryCreate succeeds.
        If InStr(url, "://") > 0 AndAlso Uri.TryCreate(url, UriKind.Absolute, target) AndAlso target.Scheme <> "javascript" AndAlso target.Scheme <> "vbscript" AndAlso target.Scheme <> "data" Then
            Return url
        End If
        Return "http://" & url
    End Function
    ''' <summary>
    ''' Removes one link by its key through sptLinkRemoveLink, with the key sent as an Int.
    ''' </summary>
    Public Sub DeleteLink(ByVal LinkKey As Long)
        d.RemoveParameters()
        d.AddParameter("@LinkKey", SqlDbType.Int, LinkKey)
        d.ExecNonQuery("sptLinkRemoveLink")
    End Sub
    ''' <summary>
    ''' Resolves the purchase markup from the project's GetMarkupFrom setting: 1 client, 2 project,
    ''' 3 item, 4 item on the project's rate sheet, 5 task. For a null setting, 5 is passed to
    ''' OverrideNull, which leads to the task branch. Each branch falls back to 0 when its source
    ''' key is missing or invalid. For example, setting 4 on a project whose ItemRateSheetKey is 0
    ''' returns 0 without any item lookup. A setting outside 1 to 5 matches no case and leaves the
    ''' Double default of 0.
    ''' </summary>
    Public Function GetPurchaseMarkup(ByVal CompanyKey As Long, ByVal ProjectKey As Long, ByVal TaskID As String, ByVal ItemID As String) As Double
        ' The project row is read first because every branch depends on its GetMarkupFrom value,
        ' and several branches also need its ClientKey, ItemMarkup or ItemRateSheetKey.
        Dim drProject As DataRow = GetProjectRow(ProjectKey)
        Dim drItem As DataRow
        Dim lItemKey As Long
        Dim lTaskKey As Long
        Select Case u.OverrideNull(drProject("GetMarkupFrom"), 5)
            Case 1  'from Client
                If u.OverrideNull(drProject("ClientKey"), 0) = 0 Then
                    GetPurchaseMarkup = 0
                    Exit Function
                Else
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", drProject("ClientKey"))
                    drItem = d.ExecuteDataRow("sptCompanyGet")
                    GetPurchaseMarkup = u.OverrideNull(drItem("ItemMarkup"), 0, 4)
                End If
            Case 2  'from Project
                GetPurchaseMarkup = u.OverrideNull(drProject("ItemMarkup"), 0, 4)
            Case 3  'from Item
                ' ValidItem is given 0 for a blank ItemID, so a blank or unknown item both end up
                ' at the zero markup below.
                lItemKey = Me.ValidItem(CompanyKey, ItemID, ItemType.Purchase, 0)
                If lItemKey = 0 Then
                    GetPurchaseMarkup = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@ItemKey", lItemKey)
                    drItem = d.ExecuteDataRow("sptItemGet")
                    GetPurchaseMarkup = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
            Case 4  'from rate sheet
                ' The rate sheet branch needs both a rate sheet on the project and a valid item;
                ' if either is missing the markup is 0.
                If u.OverrideNull(drProject("ItemRateSheetKey"), 0) > 0 Then
                    lItemKey = Me.ValidItem(CompanyKey, ItemID, ItemType.Purchase, 0)
                    If lItemKey = 0 Then
                        GetPurchaseMarkup = 0
                    Else
                        d.RemoveParameters()
                        d.AddParameter("@ItemRateSheetKey", SqlDbType.Int, drProject("ItemRateSheetKey"))
                        d.AddParameter("@ItemKey", SqlDbType.Int, lItemKey)
                        drItem = d.ExecuteDataRow("sptItemRateSheetDetailGetRate")
                        GetPurchaseMarkup = u.OverrideNull(drItem("Markup"), 0, 4)
                    End If
                Else
                    GetPurchaseMarkup = 0
                End If
            Case 5  'from Task
                ' ValidTask is called without an OverrideIfBlank, so a blank TaskID comes back as
                ' -1, which is not 0 and so goes on to sptTaskGet.
                lTaskKey = Me.ValidTask(CompanyKey, TaskID, TaskRestriction.BudgetOnly)
                If lTaskKey = 0 Then
                    GetPurchaseMarkup = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@TaskKey", lTaskKey)
                    drItem = d.ExecuteDataRow("sptTaskGet")
                    GetPurchaseMarkup = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
        End Select
    End Function
    ''' <summary>
    ''' Resolves markup for an expense receipt line from the same project GetMarkupFrom setting as
    ''' purchases. Settings 3 (item) and 4 (rate sheet) both use the expense type's own Markup,
    ''' because an expense receipt has an expense type rather than an item. An ExpenseType of 0
    ''' gives 0. The client, project and task branches read the same sources as GetPurchaseMarkup.
    ''' </summary>
    Public Function GetExpenseItemMarkup(ByVal CompanyKey As Long, ByVal ProjectKey As Long, ByVal TaskID As String, ByVal ExpenseType As Long) As Double
        Dim drProject As DataRow = GetProjectRow(ProjectKey)
        Dim drItem As DataRow
        Dim lItemKey As Long
        Dim lTaskKey As Long
        Select Case u.OverrideNull(drProject("GetMarkupFrom"), 5)
            Case 1  'from Client
                If u.OverrideNull(drProject("ClientKey"), 0) = 0 Then
                    GetExpenseItemMarkup = 0
                    Exit Function
                Else
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", drProject("ClientKey"))
                    drItem = d.ExecuteDataRow("sptCompanyGet")
                    GetExpenseItemMarkup = u.OverrideNull(drItem("ItemMarkup"), 0, 4)
                End If
            Case 2  'from Project
                GetExpenseItemMarkup = u.OverrideNull(drProject("ItemMarkup"), 0, 4)
            ' Both the item and rate-sheet settings share this branch, so a project's rate sheet
            ' does not affect expense markup.
            Case 3, 4 'from expense receipt type or rate sheet
                If ExpenseType = 0 Then
                    GetExpenseItemMarkup = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@ExpenseTypeKey", ExpenseType)
                    drItem = d.ExecuteDataRow("sptExpenseTypeGet")
                    GetExpenseItemMarkup = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
            Case 5  'from Task
                lTaskKey = Me.ValidTask(CompanyKey, TaskID, TaskRestriction.BudgetOnly)
                If lTaskKey = 0 Then
                    GetExpenseItemMarkup = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@TaskKey", lTaskKey)
                    drItem = d.ExecuteDataRow("sptTaskGet")
                    GetExpenseItemMarkup = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Resolves the commission for media lines by the same five-way GetMarkupFrom choice and the
    ''' same sources as GetPurchaseMarkup: the client's ItemMarkup, the project's ItemMarkup, the
    ''' purchase item's Markup, the rate sheet Markup for that item, or the task's Markup. Each
    ''' missing key gives 0.
    ''' </summary>
    Public Function GetMediaCommission(ByVal CompanyKey As Long, ByVal ProjectKey As Long, ByVal TaskID As String, ByVal ItemID As String) As Double
        Dim drProject As DataRow = GetProjectRow(ProjectKey)
        Dim drItem As DataRow
        Dim lItemKey As Long
        Dim lTaskKey As Long
        Select Case u.OverrideNull(drProject("GetMarkupFrom"), 5)
            Case 1 'from client
                If u.OverrideNull(drProject("ClientKey"), 0) = 0 Then
                    GetMediaCommission = 0
                    Exit Function
                Else
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", drProject("ClientKey"))
                    drItem = d.ExecuteDataRow("sptCompanyGet")
                    GetMediaCommission = u.OverrideNull(drItem("ItemMarkup"), 0, 4)
                End If
            Case 2 'from project
                GetMediaCommission = u.OverrideNull(drProject("ItemMarkup"), 0, 4)
            Case 3 'from Item
                ' Media items are validated as purchase items here, with 0 returned for a blank
                ' ID.
                lItemKey = Me.ValidItem(CompanyKey, ItemID, ItemType.Purchase, 0)
                If lItemKey = 0 Then
                    GetMediaCommission = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@ItemKey", lItemKey)
                    drItem = d.ExecuteDataRow("sptItemGet")
                    GetMediaCommission = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
            Case 4 'from rate sheet
                If u.OverrideNull(drProject("ItemRateSheetKey"), 0) > 0 Then
                    lItemKey = Me.ValidItem(CompanyKey, ItemID, ItemType.Purchase, 0)
                    If lItemKey = 0 Then
                        GetMediaCommission = 0
                    Else
                        d.RemoveParameters()
                        d.AddParameter("@ItemRateSheetKey", SqlDbType.Int, drProject("ItemRateSheetKey"))
                        d.AddParameter("@ItemKey", SqlDbType.Int, lItemKey)
                        drItem = d.ExecuteDataRow("sptItemRateSheetDetailGetRate")
                        GetMediaCommission = u.OverrideNull(drItem("Markup"), 0, 4)
                    End If
                Else
                    GetMediaCommission = 0
                End If
            Case 5  'from Task
                lTaskKey = Me.ValidTask(CompanyKey, TaskID, TaskRestriction.BudgetOnly)
                If lTaskKey = 0 Then
                    GetMediaCommission = 0
                Else
                    d.RemoveParameters()
                    d.AddParameter("@TaskKey", lTaskKey)
                    drItem = d.ExecuteDataRow("sptTaskGet")
                    GetMediaCommission = u.OverrideNull(drItem("Markup"), 0, 4)
                End If
        End Select
    End Function
    ''' <summary>
    ''' Returns True only when the company's lab list holds a row whose LabID equals labID and whose
    ''' HasLab is 1. It returns False when the list is empty, no row matches, or HasLab is anything
    ''' else.
    ''' </summary>
    Public Function hasLab(companyKey As Long, labID As String) As Boolean
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim labList As DataView = d.ExecuteDataView(CommandType.StoredProcedure, "sptLabGetCompanyList")
        If d.Populated Then
            ' Single quotes are doubled so that an ID containing a quote stays inside the
            ' RowFilter string literal instead of breaking the filter expression.
            labList.RowFilter = "LabID = '" & Replace(labID, "'", "''") & "'"
            If labList.Count > 0 Then
                If u.OverrideNull(labList(0)("HasLab"), 0) = 1 Then hasLab = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Reports whether the text holds any of the characters &amp; + ? , ' or a double quote.
    ''' Nothing and the empty string both give False before any search runs.
    ''' </summary>
    Public Function HasSpecialCharacters(ByVal sVal As String) As Boolean
        If sVal Is Nothing Then Return False
        If sVal.Length = 0 Then Return False
        If InStr(1, sVal, "&") > 0 Or InStr(1, sVal, "+") > 0 Or InStr(1, sVal, "?") > 0 Or InStr(1, sVal, ",") > 0 Or InStr(1, sVal, "'") > 0 Or InStr(1, sVal, Chr(34)) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The right check is answered by the procedure's return value, not by a result set, so
    ''' ExecNonQuery is enough; DBBool turns that value into the Boolean.
    ''' </summary>
    Public Function GetUserRight(ByVal UserKey As Long, ByVal RightID As String) As Boolean
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
        d.AddParameter("@RightID", RightID)
        d.ExecNonQuery("sptUserGetRight")
        GetUserRight = u.DBBool(d.ReturnValue)
    End Function
    ''' <summary>
    ''' The company key comes back as the procedure's return value when Populated is set; otherwise
    ''' 0 means not found.
    ''' </summary>
    Public Function GetCompanyKey(ByVal CompanyName As String) As Long
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.VarChar, 50, CompanyName)
        d.ExecNonQuery("sptCompanyGetKey")
        If d.Populated Then
            GetCompanyKey = u.DBValue(d.ReturnValue)
        Else
            GetCompanyKey = 0
        End If
    End Function
    ''' <summary>
    ''' Reads one preference column, named by Setting, from the company's preference row, so Setting
    ''' must be a column that sptPreferenceGet returns.
    ''' </summary>
    Public Function GetPreference(ByVal CompanyKey As Long, ByVal Setting As String) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptPreferenceGet")
        GetPreference = u.OverrideNull(dr(Setting))
    End Function
    ''' <summary>
    ''' Writes an action log entry that takes the company, user name and user key from the session.
    ''' Optional blanks are normalized through OverrideBlank before they are sent. The action time
    ''' is always stored in UTC.
    ''' </summary>
    Public Sub LogEvent(ByVal s As DBSession, ByVal Entity As String, ByVal EntityKey As Long, ByVal Action As String, Optional ByVal ProjectKey As Long = 0, Optional ByVal Comments As String = "", Optional ByVal Reference As String = "", Optional ByVal SourceCompanyID As String = "")
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", s.CompanyKey)
        ' A ProjectKey of 0 is passed through OverrideBlank with 0, and so is stored as 0 rather
        ' than as a null.
        d.AddParameter("@ProjectKey", u.OverrideBlank(ProjectKey, 0))
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", s.UserName)
        d.AddParameter("@Comments", u.OverrideBlank(Comments, String.Empty))
        d.AddParameter("@Reference", u.OverrideBlank(Reference, String.Empty))
        d.AddParameter("@SourceCompanyID", u.OverrideBlank(SourceCompanyID, String.Empty))
        d.AddParameter("@UserKey", s.UserKey)
        d.ExecNonQuery("sptActionLogInsert")
    End Sub
    ''' <summary>
    ''' Shorter log overload that sends only entity, key, action, UTC time, actor and comments; it
    ''' sends no company, project, reference, source company or user key.
    ''' </summary>
    Public Sub LogEvent(ByVal Entity As String, ByVal EntityKey As Long, ByVal Action As String, ByVal ActionBy As String, ByVal Comments As String)
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", ActionBy)
        d.AddParameter("@Comments", Comments)
        d.ExecNonQuery("sptActionLogInsert")
    End Sub
    ''' <summary>
    ''' Log overload for actions tied to a user key without a session: the company and the ActionBy
    ''' name are sent as database nulls, and the optional strings go in as given.
    ''' </summary>
    Public Sub LogEvent(ByVal UserKey As Long, ByVal Entity As String, ByVal EntityKey As Long, ByVal Action As String, Optional ByVal ProjectKey As Long = 0, Optional ByVal Comments As String = "", Optional ByVal Reference As String = "", Optional ByVal SourceCompanyID As String = "")
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", DBNull.Value)
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", DBNull.Value)
        d.AddParameter("@Comments", Comments)
        d.AddParameter("@Reference", Reference)
        d.AddParameter("@SourceCompanyID", SourceCompanyID)

        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("sptActionLogInsert")
    End Sub
    ''' <summary>
    ''' Same as the user-key overload, but it also records the given company key.
    ''' </summary>
    Public Sub LogEvent(ByVal UserKey As Long, ByVal companyKey As Long, ByVal Entity As String, ByVal EntityKey As Long, ByVal Action As String, Optional ByVal ProjectKey As Long = 0, Optional ByVal Comments As String = "", Optional ByVal Reference As String = "", Optional ByVal SourceCompanyID As String = "")
        d.RemoveParameters()
        d.AddParameter("@Entity", Entity)
        d.AddParameter("@EntityKey", EntityKey)
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@Action", Action)
        d.AddParameter("@ActionDate", Now.ToUniversalTime)
        d.AddParameter("@ActionBy", DBNull.Value)
        d.AddParameter("@Comments", Comments)
        d.AddParameter("@Reference", Reference)
        d.AddParameter("@SourceCompanyID", SourceCompanyID)

        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("sptActionLogInsert")
    End Sub

    ''' <summary>
    ''' Returns the activity row as given back by sptActivityGet, with no Populated check, so
    ''' callers must handle a missing row.
    ''' </summary>
    Public Function GetActivityRow(ByVal lActivityKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@ActivityKey", SqlDbType.Int, lActivityKey)
        GetActivityRow = d.ExecuteDataRow("sptActivityGet")
    End Function
    ''' <summary>
    ''' Finds the default GL account number of one kind. Most kinds read a named column from the
    ''' company's preference row. Expense asks spGetDfltExpenseGLAcct using ContactKey as the
    ''' vendor, and Sales asks spGetDfltSalesGLAcct with both the company and ContactKey as the
    ''' client. Each kind gives an empty string when its query returns nothing, and a kind not
    ''' listed returns Nothing.
    ''' </summary>
    Public Function DefaultAccountNumber(ByVal CompanyKey As Long, ByVal AccountType As DefaultAccountType, Optional ByVal ContactKey As Long = 0) As String
        ' Parameters are cleared once, before the branch, because each branch adds its own set
        ' before running exactly one query.
        d.RemoveParameters()
        Dim drPref As DataRow
        Select Case AccountType
            Case DefaultAccountType.AdvanceBilling
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("AdvBillAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.AP
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("DefaultAPAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.AR
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("DefaultARAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.Cash
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("DefaultCashAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            ' Only this branch ignores CompanyKey; the default expense account depends on the
            ' vendor alone.
            Case DefaultAccountType.Expense
                d.AddParameter("@VendorKey", ContactKey)
                drPref = d.ExecuteDataRow("spGetDfltExpenseGLAcct")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("AccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.PurchaseDiscounts
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("DiscountAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.Sales
                d.AddParameter("@CompanyKey", CompanyKey)
                d.AddParameter("@ClientKey", ContactKey)
                drPref = d.ExecuteDataRow("spGetDfltSalesGLAcct")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("AccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.UnappliedCash
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("UnappliedCashAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
            Case DefaultAccountType.WriteOff
                d.AddParameter("@CompanyKey", CompanyKey)
                drPref = d.ExecuteDataRow("sptPreferenceGet")
                If d.Populated Then
                    DefaultAccountNumber = u.OverrideNull(drPref("WriteOffAccountNumber"))
                Else
                    DefaultAccountNumber = ""
                End If
        End Select
    End Function
    ''' <summary>
    ''' Builds option tags for the approval statuses 1 to 5, with value 0 for All Statuses put first
    ''' when requested, for use inside a select element.
    ''' </summary>
    Public Function StatusList(Optional ByVal IncludeAllOption As Boolean = False) As String
        If IncludeAllOption Then
            Return "<option value='0'>All Statuses</option><option value='1'>Not Sent For Approval</option><option value='2'>Sent for Approval</option><option value='3'>Rejected</option><option value='4'>Approved</option><option value='5'>Posted</option>"
        Else
            Return "<option value='1'>Not Sent For Approval</option><option value='2'>Sent for Approval</option><option value='3'>Rejected</option><option value='4'>Approved</option><option value='5'>Posted</option>"
        End If
    End Function
    ''' <summary>
    ''' Maps status codes 1 to 4 to their display text; any other value, including 5, falls out of
    ''' the Select and returns Nothing.
    ''' </summary>
    Public Function StatusName(ByVal iStatus As Short) As String
        Select Case iStatus
            Case 1
                Return "Not Sent For Approval"
            Case 2
                Return "Sent for Approval"
            Case 3
                Return "Rejected"
            Case 4
                Return "Approved"
        End Select
    End Function
    Public Function ActiveUserList(ByVal CompanyKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@Name", DBNull.Value)
        d.AddParameter("@Active", 1)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptUserGetCompanyList"), "UserName", "UserKey")
    End Function
    Public Function RegisteredUserList(ByVal CompanyKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptUserGetRegisteredList"), "UserName", "UserKey")
    End Function
    ''' <summary>
    ''' True only when sptUserRegistered returns exactly 1; any other return value means not
    ''' registered.
    ''' </summary>
    Public Function RegisteredUser(ByVal UserKey As Long) As Boolean
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, UserKey)
        d.ExecNonQuery("sptUserRegistered")
        If d.ReturnValue = 1 Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function BillingItemList(ByVal CompanyKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptWorkTypeGetList"), "WorkTypeName", "WorkTypeKey")
    End Function
    Public Function ActiveItemList(ByVal CompanyKey As Long, ByVal ItemType As ItemType) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptItemGetActiveList"), "ItemName", "ItemKey")
    End Function
    Public Function AssignedUserList(ByVal ProjectKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", ProjectKey)
        Return u.DDBuildDropDown(d.ExecuteDataView("sptAssignmentProjectAllList"), "UserName", "UserKey")
    End Function
    ''' <summary>
    ''' Turns a typed task ID into a task key. Blank input returns OverrideIfBlank (-1 by default)
    ''' without any query, an ID the procedure rejects returns 0, and a known ID returns its
    ''' positive key. The ID is trimmed and cut to 30 characters first, so " T1 " is checked as
    ''' "T1". The blank test runs before Trim, so all-space input is not treated as blank and is
    ''' sent as an empty ID.
    ''' </summary>
    Public Function ValidTask(ByVal ProjectKey As Long, ByVal TaskID As String, ByVal Restrict As TaskRestriction, Optional ByVal OverrideIfBlank As Long = -1) As Long
        ' Len of Nothing is 0 in Visual Basic, so a Nothing ID also takes this early return.
        If Len(TaskID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@TaskID", Left(TaskID.Trim, 30))
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@Restrict", Restrict)
        d.ExecNonQuery("spTaskIDValidate")
        ' Only a positive return value counts as a key; zero and negative results both collapse to
        ' 0.
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Works like ValidTask but validates the task against a user rather than a restriction; the
    ''' same -1, 0 or key outcome applies.
    ''' </summary>
    Public Function ValidUserTask(ByVal ProjectKey As Long, ByVal TaskID As String, ByVal UserKey As Long, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(TaskID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@TaskID", Left(TaskID.Trim, 30))
        d.AddParameter("@ProjectKey", ProjectKey)
        d.AddParameter("@UserKey", UserKey)
        d.ExecNonQuery("spTaskIDUserValidate")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a project number for a company and user, trimmed and cut to 50 characters; it
    ''' returns OverrideIfBlank for blank input, 0 when not found, or the project key.
    ''' </summary>
    Public Function ValidProject(ByVal CompanyKey As Long, ByVal ProjectNumber As String, ByVal UserKey As Long, ByVal ActiveOnly As ProjectActiveStatus, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(ProjectNumber) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ProjectNumber", Left(ProjectNumber.Trim, 50))
        d.AddParameter("@UserKey", UserKey)
        d.AddParameter("@ActiveOnly", ActiveOnly)
        d.ExecNonQuery("sptProjectValidNumber")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Returns OverrideIfBlank when either the request ID is blank or no client is given, because a
    ''' request ID is only checked within a client. The ID is sent without trimming or truncation.
    ''' </summary>
    Public Function ValidProjectRequest(ByVal CompanyKey As Long, ByVal ClientKey As Long, ByVal ProjectRequestID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(ProjectRequestID) = 0 Or ClientKey = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ClientKey", ClientKey)
        d.AddParameter("@RequestID", ProjectRequestID)
        d.ExecNonQuery("sptRequestValidID")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a client ID, trimmed and cut to 50 characters, and ActiveOnly is passed on to the
    ''' procedure; the result is OverrideIfBlank, 0 or the client key.
    ''' </summary>
    Public Function ValidClient(ByVal CompanyKey As Long, ByVal CustomerID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(CustomerID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@CustomerID", Left(CustomerID.Trim, 50))
        d.AddParameter("@ActiveOnly", ActiveOnly)
        d.ExecNonQuery("sptCompanyValidClient")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates an item ID of the given item type, trimmed and cut to 50 characters; the markup
    ''' helpers pass 0 as OverrideIfBlank so that blank and unknown items read the same.
    ''' </summary>
    Public Function ValidItem(ByVal CompanyKey As Long, ByVal ItemID As String, ByVal ItemType As ItemType, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(ItemID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ItemID", Left(ItemID.Trim, 50))
        d.AddParameter("@ItemType", ItemType)
        d.ExecNonQuery("sptItemValidID")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a media market ID, trimmed and cut to 50 characters, with the same -1, 0 or key
    ''' outcomes.
    ''' </summary>
    Public Function ValidMarket(ByVal CompanyKey As Long, ByVal MarketID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(MarketID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@MarketID", Left(MarketID.Trim, 50))
        d.ExecNonQuery("sptMediaMarketValidID")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a vendor ID, trimmed and cut to 50 characters, and passes the ActiveOnly filter
    ''' through to the procedure.
    ''' </summary>
    Public Function ValidVendor(ByVal CompanyKey As Long, ByVal VendorID As String, ByVal ActiveOnly As Short, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(VendorID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@VendorID", Left(VendorID.Trim, 50))
        d.AddParameter("@ActiveOnly", ActiveOnly)
        d.ExecNonQuery("sptCompanyValidVendor")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a GL account number, trimmed and cut to 100 characters, against an account type;
    ''' the Boolean Rollup is sent as 1 or 0 for the procedure.
    ''' </summary>
    Public Function ValidGLAccount(ByVal CompanyKey As Long, ByVal AccountNumber As String, ByVal AccountType As GLAccountType, ByVal Rollup As Boolean, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(AccountNumber) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@AccountNumber", Left(AccountNumber.Trim, 100))
        d.AddParameter("@AccountType", AccountType)
        If Rollup Then
            d.AddParameter("@Rollup", 1)
        Else
            d.AddParameter("@Rollup", 0)
        End If
        d.ExecNonQuery("sptGLAccountValidAccount")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Validates a class ID, trimmed and cut to 50 characters, with the same blank, not-found and
    ''' key outcomes as the other validators.
    ''' </summary>
    Public Function ValidClassID(ByVal CompanyKey As Long, ByVal ClassID As String, Optional ByVal OverrideIfBlank As Long = -1) As Long
        If Len(ClassID) = 0 Then
            Return OverrideIfBlank
        End If
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", CompanyKey)
        d.AddParameter("@ClassID", Left(ClassID.Trim, 50))
        d.ExecNonQuery("sptClassValidID")
        If d.ReturnValue > 0 Then
            Return d.ReturnValue
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Gives the display name of each GL account type; any value not listed returns "No Type"
    ''' rather than Nothing.
    ''' </summary>
    Public Function GLAccountTypeName(ByVal iAccountType As GLAccountType) As String
        Select Case iAccountType
            Case GLAccountType.Bank
                Return "Bank"
            Case GLAccountType.AR
                Return "Accounts Recievable"
            Case GLAccountType.CurrentAsset
                Return "Current Asset"
            Case GLAccountType.FixedAsset
                Return "Fixed Asset"
            Case GLAccountType.OtherAsset
                Return "Other Asset"
            Case GLAccountType.AP
                Return "Accounts Payable"
            Case GLAccountType.CurrentLiability
                Return "Current Liability"
            Case GLAccountType.LongTermLiability
                Return "Long Term Liability"
            Case GLAccountType.EquityNoClose
                Return "Equity - Does not Close"
            Case GLAccountType.EquityClose
                Return "Equity - Closes"
            Case GLAccountType.RetainedEarnings
                Return "Retained Earnings"
            Case GLAccountType.Income
                Return "Income"
            Case GLAccountType.IncomeOther
                Return "Other Income"
            Case GLAccountType.COGS
                Return "Cost of Goods Sold"
            Case GLAccountType.Expenses
                Return "Expenses"
            Case GLAccountType.ExpensesOther
                Return "Other Expenses"
        End Select
        Return "No Type"
    End Function
    ''' <summary>
    ''' Emits a script block that closes the current browser window when the page renders.
    ''' </summary>
    Public Function CloseScript() As String
        Dim s As String
        s = "<script language=javascript>"
        s = s & "window.close();"
        s = s & "</script>"
        CloseScript = s
    End Function
    ''' <summary>
    ''' Wraps the caller's JavaScript in a script block exactly as given, without escaping, so
    ''' FunctionCall must already be valid script.
    ''' </summary>
    Public Function Script(ByVal FunctionCall As String) As String
        Dim s As String
        s = "<script language=javascript>"
        s = s & FunctionCall
        s = s & "</script>"
        Script = s
    End Function
    ''' <summary>
    ''' Submits the named form on the window that opened this one, so the opener refreshes with its
    ''' data, and only then closes this window; sFormName must match a form name on the opener page.
    ''' </summary>
    Public Function CloseScript(ByVal sFormName As String) As String
        Dim s As String
        s = "<script language=javascript>"
        s = s & "window.opener.document." & sFormName & ".submit();"
        s = s & "window.close();"
        s = s & "</script>"
        CloseScript = s
    End Function

    ''' <summary>
    ''' Returns "First Last" for a user key, or an empty string when the key is 0 or no user row
    ''' comes back.
    ''' </summary>
    Public Function UserName(ByVal UserKey As Long) As String
        If u.OverrideBlank(UserKey, 0) = 0 Then
            UserName = ""
        Else
            d.RemoveParameters()
            d.AddParameter("@UserKey", UserKey)
            Dim drUser As DataRow = d.ExecuteDataRow("sptUserGetBasicInfo")
            If d.Populated Then
                UserName = u.OverrideNull(drUser("FirstName")) & " " & u.OverrideNull(drUser("LastName"))
            Else
                UserName = ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the company name for a key, or an empty string when the key is 0 or no company row
    ''' comes back.
    ''' </summary>
    Public Function CompanyName(ByVal CompanyKey As Long) As String
        If u.OverrideBlank(CompanyKey, 0) = 0 Then
            CompanyName = ""
        Else
            d.RemoveParameters()
            d.AddParameter("@CompanyKey", CompanyKey)
            Dim drC As DataRow = d.ExecuteDataRow("sptCompanyGet")
            If d.Populated Then
                CompanyName = u.OverrideNull(drC("CompanyName"))
            Else
                CompanyName = ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Names item types 0 to 2; any other value returns Nothing.
    ''' </summary>
    Public Function ItemTypeName(ByVal ItemType As Short) As String
        Select Case ItemType
            Case 0
                Return "Purchasing Item"
            Case 1
                Return "Print Type"
            Case 2
                Return "Media Type"
        End Select
    End Function
    ''' <summary>
    ''' Formats a GL account by Style: 1 gives the name, 2 gives "number - name", and any other
    ''' value gives the number alone. For example, Style 2 with number 4000 and name Sales gives
    ''' "4000 - Sales". A key of 0 or a missing account gives an empty string.
    ''' </summary>
    Public Function AccountName(ByVal GLAccountKey As Long, Optional ByVal Style As Short = 1) As String
        If u.OverrideBlank(GLAccountKey, 0) = 0 Then
            AccountName = ""
        Else
            d.RemoveParameters()
            d.AddParameter("@GLAccountKey", GLAccountKey)
            Dim drA As DataRow = d.ExecuteDataRow("sptGLAccountGet")
            If d.Populated Then
                If Style = 1 Then
                    AccountName = u.OverrideNull(drA("AccountName"))
                ElseIf Style = 2 Then
                    AccountName = u.OverrideNull(drA("AccountNumber")) & " - " & u.OverrideNull(drA("AccountName"))
                Else
                    AccountName = u.OverrideNull(drA("AccountNumber"))
                End If
            Else
                AccountName = ""
            End If
        End If
    End Function
    ''' <summary>
    ''' Emits a JavaScript sort function that stores the sort field in a hidden input and posts the
    ''' first form. Clicking the same field again appends " DESC", and a third click restores
    ''' ascending order because "Name DESC" no longer equals "Name". So the sequence runs Name, Name
    ''' DESC, Name.
    ''' </summary>
    Public Function SortScript(ByVal sFuncName As String, ByVal HiddenFieldName As String) As String
        Dim sScript As String
        sScript = "<script language=javascript>"
        sScript = sScript & "function " & sFuncName & "(fld) {"
        sScript = sScript & "if(document.forms[0]." & HiddenFieldName & ".value==fld){"
        sScript = sScript & "document.forms[0]." & HiddenFieldName & ".value=fld+' DESC';"
        sScript = sScript & "} else {"
        sScript = sScript & "document.forms[0]." & HiddenFieldName & ".value=fld;}"
        sScript = sScript & "document.forms[0].submit();}"
        sScript = sScript & "</script>"
        SortScript = sScript
    End Function

    ''' <summary>
    ''' Deletes every attachment of an entity, one at a time through DeleteAttachment, scoped to the
    ''' company.
    ''' </summary>
    Public Sub DeleteAttachments(ByVal Entity As String, ByVal EntityKey As Long, ByVal CompanyKey As Long)
        ' The listing uses its own DAL instance, separate from the field d that DeleteAttachment
        ' resets and reuses for each row, so the delete calls do not touch the listing's
        ' parameters.
        Dim d As New DAL
        d.RemoveParameters()
        d.AddParameter("@AssociatedEntity", SqlDbType.VarChar, 50, Entity)
        d.AddParameter("@EntityKey", SqlDbType.Int, EntityKey)
        Dim dv As DataView = d.ExecuteDataView("sptAttachmentGetEntityList")
        Dim dvr As DataRowView
        If d.Populated Then
            For Each dvr In dv

                DeleteAttachment(dvr("AttachmentKey"), CompanyKey)
            Next
        End If
        dv.Dispose()
        dv = Nothing
        ' dvr is declared outside the loop, so it is cleared here together with the disposed view.
        dvr = Nothing
    End Sub
    ''' <summary>
    ''' Deletes one attachment record of the company through sptAttachmentDelete, on the shared d.
    ''' </summary>
    Public Sub DeleteAttachment(ByVal AttachmentKey As Long, ByVal CompanyKey As Long)
        ' Clearing first matters because DeleteAttachments calls this once per row on the same
        ' shared d.
        d.RemoveParameters()
        d.AddParameter("@AttachmentKey", AttachmentKey)
        d.AddParameter("@CompanyKey", CompanyKey)
        d.ExecNonQuery("sptAttachmentDelete")
    End Sub
    ''' <summary>
    ''' Recalculates project rollups. A non-empty sProjectKeys, given as pipe-separated keys such as
    ''' "12|15", rolls up each listed project with the transaction and filter flags. Otherwise a
    ''' positive lCompanyKey rolls up that company's projects, and -1 rolls up every company. Any
    ''' other key does nothing. The per-project path ignores the company options, and the company
    ''' path ignores the transaction and filter flags.
    ''' </summary>
    Public Sub ProjectRollup(ByVal lCompanyKey As Long, ByVal sProjectKeys As String, ByVal TranType As ProjectRollupTranType, ByVal iBaseRollup As Integer, ByVal iApproved As Integer, ByVal iUnbilled As Integer, ByVal iWriteOff As Integer, Optional ByVal iCompanyActiveOnly As Integer = 0, Optional iCompanyPurchasingOnly As Integer = 0)
        Dim a() As String
        Dim i As Long
        Dim lKey As Long
        'If filtered for specific projects, loop through the array and rollup the project
        a = Split(sProjectKeys, "|")
        If Len(sProjectKeys) > 0 Then
            For i = 0 To a.Length - 1
                ' CLng throws on a non-numeric element, including the empty element that a
                ' trailing or doubled pipe leaves in the array.
                lKey = CLng(a(i))
                ' The timeout is set on the shared DAL and stays in effect for later calls made
                ' through d.
                d.CommandTimeOut = 600  '10 minutes
                d.RemoveParameters()
                d.AddParameter("@ProjectKey", lKey)

                d.AddParameter("@TranType", TranType)
                d.AddParameter("@BaseRollup", iBaseRollup)
                d.AddParameter("@Approved", iApproved)
                d.AddParameter("@Unbilled", iUnbilled)
                d.AddParameter("@WriteOff", iWriteOff)
                d.ExecNonQuery("sptProjectRollupUpdate")
            Next
        Else
            'If filtering by company, then filter by company key
            If lCompanyKey > 0 Then
                d.CommandTimeOut = 600  '10 minutes
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", lCompanyKey)
                d.AddParameter("@ActiveOnly", iCompanyActiveOnly)
                d.AddParameter("@PurchasingOnly", iCompanyPurchasingOnly)
                d.ExecNonQuery("sptProjectRollupUpdateCompany")
            Else
                If lCompanyKey = -1 Then
                    ' The all-company run gets a one-hour timeout (3600 seconds) against ten
                    ' minutes (600 seconds) for a single company, since it covers every company's
                    ' projects.
                    d.CommandTimeOut = 3600  '60 minutes
                    d.RemoveParameters()
                    ' A null @CompanyKey is how the procedure is asked to cover all companies.
                    d.AddParameter("@CompanyKey", DBNull.Value)
                    d.AddParameter("@ActiveOnly", iCompanyActiveOnly)
                    d.AddParameter("@PurchasingOnly", iCompanyPurchasingOnly)
                    d.ExecNonQuery("sptProjectRollupUpdateCompany")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the company name, or the text "Unknown" when no row comes back.
    ''' </summary>
    Public Function GetCompanyName(ByVal lCompanyKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, lCompanyKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptCompanyGet")
        If d.Populated Then
            GetCompanyName = dr("CompanyName")
        Else
            GetCompanyName = "Unknown"
        End If
    End Function
    ''' <summary>
    ''' Returns the raw company row without a Populated check; GetCompanyAddress and
    ''' GetClientAddress turn it into an ASObject.
    ''' </summary>
    Public Function GetCompanyRow(ByVal lCompanyKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, lCompanyKey)
        GetCompanyRow = d.ExecuteDataRow("sptCompanyGet")
    End Function
    Public Function GetGLCompanyRow(ByVal GLCompanyKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@GLCompanyKey", SqlDbType.Int, GLCompanyKey)
        GetGLCompanyRow = d.ExecuteDataRow("sptGLCompanyGet")
    End Function

    ''' <summary>
    ''' Returns the campaign row as sptCampaignGet gives it, without a Populated check.
    ''' </summary>
    Public Function GetCampaignRow(ByVal CampaignKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CampaignKey", SqlDbType.Int, CampaignKey)
        Return d.ExecuteDataRow("sptCampaignGet")

    End Function
    ''' <summary>
    ''' Uses a private DAL, so it can be called during other work on d without changing d's
    ''' parameters or return value.
    ''' </summary>
    Public Function GetAccountName(ByVal lGLAccountKey As Long) As String
        Dim d As New DAL
        d.RemoveParameters()
        d.AddParameter("@GLAccountKey", SqlDbType.Int, lGLAccountKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptGLAccountGet")
        If d.Populated Then
            ' Formats the account as "number - name".
            GetAccountName = dr("AccountNumber") & " - " & dr("AccountName")
        Else
            GetAccountName = "Unknown"
        End If
    End Function
    Public Function GetUserName(ByVal lUserKey As Long) As String
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, lUserKey)
        d.AddParameter("@UserID", SqlDbType.TinyInt, DBNull.Value)
        Dim dr As DataRow = d.ExecuteDataRow("sptUserGet")
        If d.Populated Then
            GetUserName = dr("FirstName") & " " & dr("LastName")
        Else
            GetUserName = "Unknown"
        End If
    End Function
    Public Function GetUserRow(ByVal lUserKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@UserKey", SqlDbType.Int, lUserKey)
        d.AddParameter("@UserID", SqlDbType.TinyInt, DBNull.Value)
        GetUserRow = d.ExecuteDataRow("sptUserGet")
    End Function
    Public Function GetPreferenceRow(ByVal CompanyKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", SqlDbType.Int, CompanyKey)
        GetPreferenceRow = d.ExecuteDataRow("sptPreferenceGet")
    End Function
    ''' <summary>
    ''' Basic project row used by the markup helpers, read through the shared d; calling it resets
    ''' d's parameters.
    ''' </summary>
    Public Function GetProjectRow(ByVal lProjectKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        GetProjectRow = d.ExecuteDataRow("sptProjectGetBasic")
    End Function
    Public Function GetOfficeName(ByVal lOfficeKey As Long) As String
        ' A freshly built DAL has no earlier parameters, so these private-DAL lookups skip
        ' RemoveParameters.
        Dim d As New DAL
        d.AddParameter("@OfficeKey", SqlDbType.Int, lOfficeKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptOfficeGet")
        If d.Populated Then
            GetOfficeName = dr("OfficeName")
        Else
            GetOfficeName = "Unknown"
        End If
    End Function
    Public Function GetDepartmentName(ByVal lDepartmentKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@DepartmentKey", SqlDbType.Int, lDepartmentKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptDepartmentGet")
        If d.Populated Then
            GetDepartmentName = dr("DepartmentName")
        Else
            GetDepartmentName = "Unknown"
        End If
    End Function
    Public Function GetProjectName(ByVal lProjectKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptProjectGetBasic")
        If d.Populated Then
            ' Joins the project number and name with " \ ".
            GetProjectName = dr("ProjectNumber") & " \ " & dr("ProjectName")
        Else
            GetProjectName = "Unknown"
        End If
    End Function
    Public Function GetProjectNumber(ByVal lProjectKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@ProjectKey", SqlDbType.Int, lProjectKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptProjectGetBasic")
        If d.Populated Then
            GetProjectNumber = dr("ProjectNumber")
        Else
            GetProjectNumber = "Unknown"
        End If
    End Function
    Public Function GetTaskName(ByVal lTaskKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@TaskKey", SqlDbType.Int, lTaskKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptTaskGet")
        If d.Populated Then
            GetTaskName = dr("TaskID") & " - " & dr("TaskName")
        Else
            GetTaskName = "Unknown"
        End If
    End Function
    ''' <summary>
    ''' Returns the task row from a private DAL, with no Populated check.
    ''' </summary>
    Public Function GetTaskRow(ByVal lTaskKey As Long) As DataRow
        Dim d As New DAL
        d.AddParameter("@TaskKey", SqlDbType.Int, lTaskKey)
        GetTaskRow = d.ExecuteDataRow("sptTaskGet")
    End Function
    Public Function GetFormDefName(ByVal lFormDefKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@FormDefKey", SqlDbType.Int, lFormDefKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptFormDefGet")
        If d.Populated Then
            GetFormDefName = dr("FormName")
        Else
            GetFormDefName = "Unknown"
        End If
    End Function
    Public Function GetFormDefRow(ByVal lFormDefKey As Long) As DataRow
        Dim d As New DAL
        d.AddParameter("@FormDefKey", SqlDbType.Int, lFormDefKey)
        GetFormDefRow = d.ExecuteDataRow("sptFormDefGet")
    End Function

    ''' <summary>
    ''' Builds a display address for a company. The GL company's D-prefixed address is used only
    ''' when Address1, City and PostalCode are all non-blank. Otherwise, or when GLCompanyKey is not
    ''' positive, the company's default address record is loaded. For example, a GL company with a
    ''' street and city but no postal code falls back to the company default. If neither source is
    ''' found the result is an empty ASObject.
    ''' </summary>
    Public Function GetCompanyAddress(ByVal GLCompanyKey As Long, ByVal CompanyKey As Long) As ASObject
        Dim asAddress As New ASObject

        If GLCompanyKey > 0 Then
            Dim asGLCompany As ASObject = u.getASObjectFromDataRow(GetGLCompanyRow(GLCompanyKey))
            'Ensure that shipping address has all required fields to build the address for display
            If Not asGLCompany Is Nothing Then
                ' Partial addresses are rejected as a whole, so a display never mixes fields from
                ' the two sources.
                If u.OverrideBlank(asGLCompany("DAddress1")).Length > 0 And u.OverrideBlank(asGLCompany("DCity")).Length > 0 And u.OverrideBlank(asGLCompany("DPostalCode")).Length > 0 Then
                    asAddress.Add("Address1", u.OverrideBlank(asGLCompany("DAddress1")))
                    asAddress.Add("Address2", u.OverrideBlank(asGLCompany("DAddress2")))
                    asAddress.Add("Address3", u.OverrideBlank(asGLCompany("DAddress3")))
                    asAddress.Add("City", u.OverrideBlank(asGLCompany("DCity")))
                    asAddress.Add("State", u.OverrideBlank(asGLCompany("DState")))
                    asAddress.Add("Country", u.OverrideBlank(asGLCompany("DCountry")))
                    asAddress.Add("PostalCode", u.OverrideBlank(asGLCompany("DPostalCode")))
                End If
            End If
        End If 'GLCompanyKey > 0 
        'If the shipping address is blank, go against the company table
        If IsNothing(asAddress) Or asAddress.Count = 0 Then
            Dim asCompany As ASObject = u.getASObjectFromDataRow(GetCompanyRow(CompanyKey))
            ' A default address key of 0 or blank leaves the empty ASObject as the result.
            If u.OverrideBlank(asCompany("DefaultAddressKey"), 0) > 0 Then
                d.RemoveParameters()
                d.AddParameter("@AddressKey", asCompany("DefaultAddressKey"))
                asAddress = d.ExecuteASObject("sptAddressGet")
            End If
        End If

        Return asAddress
    End Function

    ''' <summary>
    ''' Chooses a client address in priority order. A positive invoiceAddressKey is loaded directly.
    ''' A key of -1 asks for the client's default address first. After that, the client's billing
    ''' address is tried, and the default address is the last resort. For example, a key of 0 on a
    ''' client with no billing address returns the default address. If nothing is found, an empty
    ''' ASObject comes back.
    ''' </summary>
    Public Function GetClientAddress(ByVal ClientKey As Long, Optional ByVal invoiceAddressKey As Long = 0) As ASObject
        Dim asAddress As New ASObject
        If invoiceAddressKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@AddressKey", invoiceAddressKey)
            asAddress = d.ExecuteASObject("sptAddressGet")
            Return asAddress
        Else
            Dim asCompany As ASObject = u.getASObjectFromDataRow(GetCompanyRow(ClientKey))

            ' The -1 flag is for the default address; if the client has none, the code goes on to
            ' the billing address.
            If invoiceAddressKey = -1 Then '-1 specified as the flag to get the default address
                If u.OverrideBlank(asCompany("DefaultAddressKey"), 0) > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@AddressKey", asCompany("DefaultAddressKey"))
                    asAddress = d.ExecuteASObject("sptAddressGet")
                    Return asAddress
                End If
            End If
            'Otherwise go against the automatically created billing address (with a record type of client used for billing)
            If u.OverrideBlank(asCompany("BillingAddressKey"), 0) > 0 Then
                d.RemoveParameters()
                d.AddParameter("@AddressKey", asCompany("BillingAddressKey"))
                asAddress = d.ExecuteASObject("sptAddressGet")
            End If
            'If no address was found using the above logic, use the orginal logic to get the "Primary" address
            If IsNothing(asAddress) Or asAddress.Count = 0 Then
                If u.OverrideBlank(asCompany("DefaultAddressKey"), 0) > 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@AddressKey", asCompany("DefaultAddressKey"))
                    asAddress = d.ExecuteASObject("sptAddressGet")
                End If
            End If
            Return asAddress
        End If
    End Function
    ''' <summary>
    ''' Returns the project's tax address through two lookups, first the project's TaxAddressKey and
    ''' then that address record; a project key of 0 or less, or no tax address, gives an empty
    ''' ASObject.
    ''' </summary>
    Public Function GetProjectAddress(ByVal projectKey As Long) As ASObject
        Dim asAddress As New ASObject
        Dim asProject As New ASObject

        If projectKey > 0 Then
            d.RemoveParameters()
            d.AddParameter("@ProjectKey", projectKey)
            asProject = d.ExecuteASObject("sptProjectAddressGet")
            If u.OverrideBlank(asProject("TaxAddressKey"), 0) > 0 Then
                d.RemoveParameters()
                d.AddParameter("@AddressKey", asProject("TaxAddressKey"))
                asAddress = d.ExecuteASObject("sptAddressGet")
                Return asAddress
            End If
        End If
        Return asAddress
    End Function

    ''' <summary>
    ''' Returns the invoice row as sptInvoiceGet gives it, without a Populated check.
    ''' </summary>
    Public Function GetInvoiceRow(ByVal InvoiceKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@InvoiceKey", InvoiceKey)
        GetInvoiceRow = d.ExecuteDataRow("sptInvoiceGet")
    End Function
    Public Function GetLeadRow(ByVal LeadKey As Long) As DataRow
        d.RemoveParameters()
        d.AddParameter("@LeadKey", SqlDbType.Int, LeadKey)
        GetLeadRow = d.ExecuteDataRow("sptLeadGet")
    End Function
    ''' <summary>
    ''' Formats the class as "ID - name" through a private DAL, with "Unknown" when no row comes
    ''' back.
    ''' </summary>
    Public Function GetClassName(ByVal lClassKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@ClassKey", SqlDbType.Int, lClassKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptClassGet")
        If d.Populated Then
            GetClassName = dr("ClassID") & " - " & dr("ClassName")
        Else
            GetClassName = "Unknown"
        End If
    End Function
    Public Function GetStatusName(ByVal lProjectStatusKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@ProjectStatusKey", SqlDbType.Int, lProjectStatusKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptProjectStatusGet")
        If d.Populated Then
            GetStatusName = dr("ProjectStatus")
        Else
            GetStatusName = "Unknown"
        End If
    End Function
    Public Function GetLeadStatusName(ByVal lLeadStatusKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@LeadStatusKey", SqlDbType.Int, lLeadStatusKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptLeadStatusGet")
        If d.Populated Then
            GetLeadStatusName = dr("LeadStatusName")
        Else
            GetLeadStatusName = "Unknown"
        End If
    End Function
    Public Function GetProjectTypeName(ByVal lProjectTypeKey As Long) As String
        Dim d As New DAL
        d.AddParameter("@ProjectTypeKey", SqlDbType.Int, lProjectTypeKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptProjectTypeGet")
        If d.Populated Then
            GetProjectTypeName = dr("ProjectTypeName")
        Else
            GetProjectTypeName = "Unknown"
        End If
    End Function
    ''' <summary>
    ''' Converts a UTC time to the local time of the zone stored under TimeZoneIndex in tzs. When
    ''' the index has no entry, the time comes back unchanged. Hashtable keys compare boxed values,
    ''' so the table must be keyed by Integer; keys stored as Long would never match.
    ''' </summary>
    Public Function ToLocalTime(ByVal dteTime As DateTime, ByVal TimeZoneIndex As Integer, ByVal tzs As Hashtable) As DateTime
        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = tzs(TimeZoneIndex)
        Else
            Return dteTime
        End If
        Dim t As DateTime = tz.ToLocalTime(dteTime)
        tz = Nothing
        Return t
    End Function
    ''' <summary>
    ''' Converts a zone's local time to UTC, telling the zone whether that local time falls in
    ''' daylight saving time; an unknown index returns the time unchanged.
    ''' </summary>
    Public Function ToUTCTime(ByVal dteTime As DateTime, ByVal TimeZoneIndex As Integer, ByVal tzs As Hashtable) As DateTime
        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = tzs(TimeZoneIndex)
        Else
            Return dteTime
        End If
        Dim t As DateTime = tz.ToUniversalTime(dteTime, tz.IsDaylightSavingTime(dteTime))
        tz = Nothing
        Return t
    End Function
    ''' <summary>
    ''' Looks up the zone object for an index, returning Nothing when the table has no entry for it.
    ''' </summary>
    Public Function TimeZone(ByVal TimeZoneIndex As Integer, ByVal tzs As Hashtable) As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            Return tzs(TimeZoneIndex)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Stores a destination URL for a user and returns a launch link whose query carries the
    ''' encrypted new URL key. It returns an empty string when the insert gives back no positive
    ''' key. When the company has an SSO prefix and the NonSSOPrefix app setting is set, the host
    ''' prefix after "//" is swapped first, so SSO users land on their own host. The expiry is
    ''' stored only when a date is given.
    ''' </summary>
    Public Function insertUrl(ByVal TMSettings As Config, ByVal companyKey As Long, ByVal userKey As Long, ByVal destinationUrl As String, Optional ByVal dateExpires As DateTime = Nothing) As String
        Dim drPref As DataRow = GetPreferenceRow(companyKey)
        'check if sso is on and if so, change the prefix of the link to the one used by sso clients
        If drPref IsNot Nothing Then
            Dim ssoPrefix As String = u.OverrideNull(drPref("SSOURLPrefix"))
            Dim nonSSOPrefix As String = u.OverrideBlank(u.GetAppSetting("NonSSOPrefix"))
            If ssoPrefix.Length > 0 And nonSSOPrefix.Length > 0 Then
                ' Only the prefix right after "//" is replaced, so the same text appearing
                ' elsewhere in the path or query is left alone.
                destinationUrl = destinationUrl.Replace("//" & nonSSOPrefix, "//" & ssoPrefix)
            End If
        End If

        d.RemoveParameters()

        d.AddParameter("@CompanyKey", SqlDbType.Int, 16, companyKey)
        d.AddParameter("@UserKey", SqlDbType.Int, 16, userKey)
        d.AddParameter("@DestinationUrl", SqlDbType.VarChar, 8000, destinationUrl)
        ' A DateTime parameter left out defaults to Nothing, which is DateTime.MinValue, so this
        ' test tells a given date from one that was left out.
        If dateExpires <> Nothing Then
            d.AddParameter("@DateExpires", SqlDbType.DateTime, 16, u.DBDateValue(dateExpires))
        End If
        d.ExecuteDataTable("sptUrlInsert")
        ' The new URL record's key comes back as the procedure's return value; a value of 0 or
        ' less means no record was made.
        If d.ReturnValue > 0 Then
            Dim url As Int32 = d.ReturnValue
            ' A localhost site serves the launch page at the site root, while other sites serve it
            ' under the platinum folder.
            If TMSettings.SiteID = "localhost" Then
                Return u.EndsWith(TMSettings.WebPublicSiteAddress, "/") + "launch.aspx?link=" + u.Encrypt(url, True, False)
            Else
                Return u.EndsWith(TMSettings.WebPublicSiteAddress, "/") + "platinum/launch.aspx?link=" + u.Encrypt(url, True, False)
            End If
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Resolves a stored URL key to its destination. A null DateExpires never expires, and a set
    ''' expiry must be later than the current UTC time. An expired or unknown key returns the
    ''' link-expired page, which is the local development copy when InstallLocation is DEVELOPMENT
    ''' and otherwise the page under the public site address.
    ''' </summary>
    Public Function getUrl(ByVal linkKey As String) As String
        d.RemoveParameters()
        d.AddParameter("@UrlKey", linkKey)
        Dim dr As DataRow = d.ExecuteDataRow("sptUrlGet")
        If dr IsNot Nothing Then
            If Not IsDBNull(dr("DateExpires")) Then
                Dim expirationDate As Date = CDate(dr("DateExpires"))
                ' The expiry is compared against UTC time, matching the UTC dates that
                ' getCompanyEmailExpirationDaysDefault produces.
                If expirationDate > Now.ToUniversalTime Then
                    Return dr("DestinationURL")
                Else
                    If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                        Return "http://localhost/WJAPP/errorpages/LinkExpired.html"
                    Else
                        Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/errorpages/LinkExpired.html"
                    End If
                End If
            Else
                Return dr("DestinationURL")
            End If
        Else
            If u.GetAppSetting("InstallLocation").ToUpper = "DEVELOPMENT" Then
                Return "http://localhost/WJAPP/errorpages/LinkExpired.html"
            Else
                Return u.EndsWith(u.GetAppSetting("PublicSiteAddress"), "/") & "platinum/errorpages/LinkExpired.html"
            End If
        End If
    End Function

    ''' <summary>
    ''' Gives the expiry for emailed links: current UTC time plus the company's
    ''' EmailLinkExpirationDays when that is positive, otherwise one year (365 days) from now. For
    ''' example, a setting of 7 gives a date seven days from now in UTC. ISNULL in the query turns a
    ''' missing setting into 0, so it takes the one-year default.
    ''' </summary>
    Public Function getCompanyEmailExpirationDaysDefault(ByVal companyKey As Long) As DateTime
        ' NOLOCK reads the preference without waiting on locks held by other transactions.
        Dim cmdText As String = "Select ISNULL(p.EmailLinkExpirationDays, 0) As EmailLinkExpirationDays From tPreference p (NOLOCK) "
        cmdText &= "Where p.CompanyKey = " & companyKey
        d.RemoveParameters()
        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, cmdText)
        If dr("EmailLinkExpirationDays") > 0 Then
            Dim today As Date = Now()
            today = today.ToUniversalTime
            Return today.AddDays(dr("EmailLinkExpirationDays"))
        Else
            Dim today As Date = Now()
            today = today.ToUniversalTime
            ' Zero or a negative number of days gives the one-year default.
            today = today.AddDays(365)
            Return today.ToString()
        End If
    End Function

End Class
End Namespace

#Region " Imports "

Imports Google.GData.Client
Imports Google.GData.Calendar
Imports Google.GData.Extensions
Imports System.Web
Imports com.TheSilentGroup.Fluorine
Imports System.Globalization
Imports System.Net.Mail
Imports WelneLio.Framework.Converters
Imports WelneLio.Framework.Google
Imports WelneLio.Framework

#End Region

Namespace Support
''' <summary>
''' Serves calendar requests from a remote client. Each request method that takes an ASObject calls
''' initRequest, reads its inputs from parms, runs stored procedures or built SQL text, and attaches
''' result tables to response with addTable before closing with setEndTime or setResponse. Folder
''' keys carry their kind in their size: keys above ACTIVITY_FOLDER_KEY, TASK_FOLDER_KEY,
''' FORM_FOLDER_KEY or TIME_FOLDER_KEY mark activity, task, form or time folders for the user whose
''' key is the remainder, other non-negative keys are calendar folders, and negative keys are shared
''' calendars. All queries go through the one inherited l object, so parameters are reset between
''' calls and output parameters must be read before the next reset. Pull-calendar folders are
''' fetched over HTTP and turned into rows shaped like the normal event procedure's result.
''' </summary>
Public Class CalendarManager : Inherits RemoteObjectHandler
  ''' <summary>
  ''' Settings used only by getPullCalendar to build the remote page address from SiteID and
  ''' WebPublicSiteAddress.
  ''' </summary>
  Private TMSettings As Config
  Public Const EVENT_EDIT_LEVEL_NONE As Integer = 0
  Public Const EVENT_EDIT_LEVEL_VIEW As Integer = 1
  Public Const EVENT_EDIT_LEVEL_EDIT As Integer = 2
  Public Const SHOW_TIME_AS_FREE As Integer = 1
  Public Const SHOW_TIME_AS_TENTATIVE As Integer = 2
  Public Const SHOW_TIME_AS_BUSY As Integer = 3
  Public Const SHOW_TIME_AS_OUT_OF_OFFICE As Integer = 4
  ''' <summary>
  ''' Offsets added to a user key to build a folder key of a given kind; getEvents tests them from
  ''' largest to smallest and subtracts the matching one to recover the user key.
  ''' </summary>
  Public Const ACTIVITY_FOLDER_KEY As Integer = 1000000000
  Public Const TASK_FOLDER_KEY As Integer = 2000000000
  ''' <summary>
  ''' Declared Long because 3000000000 and 6000000000 exceed Integer.MaxValue (2147483647), so these
  ''' two would not fit in Integer.
  ''' </summary>
  Public Const FORM_FOLDER_KEY As Long = 3000000000
  Public Const TIME_FOLDER_KEY As Long = 6000000000
  Public Const FOLDER_GROUP_BY_NONE As Integer = 0
  Public Const FOLDER_GROUP_BY_DEPARTMENT As Integer = 1
  Public Const FOLDER_GROUP_BY_OFFICE As Integer = 2
  Public Const SEND_NOTIFICATIONS_ALWAYS As Integer = 0
  Public Const SEND_NOTIFICATIONS_ASK As Integer = 1
  Public Const SEND_NOTIFICATIONS_NEVER As Integer = 2

  ''' <summary>
  ''' Keeps the passed data object in the inherited field that every query in this class goes
  ''' through, and the settings for getPullCalendar.
  ''' </summary>
  Public Sub New(ByVal d As DAL, ByVal TMSettings As Config)
    l = d
    Me.TMSettings = TMSettings
  End Sub

  ''' <summary>
  ''' Builds one table per displayed calendar folder, named by a kind prefix plus the folder key,
  ''' plus an optional Reminders table, and stamps the response with the server's UTC time so the
  ''' client can send it back as checkTime on the next auto-refresh.
  ''' </summary>
  Public Function getEvents(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    Dim timeStamp As DateTime
    ' Prefers the database clock so all clients compare against one source; if the query fails the
    ' local clock converted to UTC is used instead.
    Try
      l.RemoveParameters()
      timeStamp = l.ExecScalar(CommandType.Text, "SELECT GETUTCDATE() AS TimeStamp")
    Catch ex As Exception
      timeStamp = Now.ToUniversalTime
    End Try
    response("timeStamp") = timeStamp

    ' A blank autoRefresh counts as 0, so a first load is not an auto-refresh.
    Dim autoRefresh As Boolean = DBBool(OverrideBlank(parms("autoRefresh"), 0, ""))

    Dim displayCalendars As Array = CType(parms("displayCalendars"), Array)
    Dim blockOutOnly As Boolean = OverrideBlank(parms("blockOutOnly"), False, "")
    Dim allowPartialDayBlockouts As Boolean = OverrideBlank(parms("allowPartialDayBlockouts"), False, "")
    Dim folderKey As Long, display As Boolean, loaded As Boolean
    ' Each entry gives folderKey, display and loaded; blanks default to 0, False and False, so an
    ' entry with only a key is skipped.
    For i As Integer = 0 To displayCalendars.Length - 1
      folderKey = OverrideBlank(displayCalendars(i)("folderKey"), 0, "")
      display = OverrideBlank(displayCalendars(i)("display"), False, "")
      loaded = OverrideBlank(displayCalendars(i)("loaded"), False, "")
      'if calendar is set to be displayed and haven't been loaded yet
      If display And ((Not loaded) Or (autoRefresh And folderKey < ACTIVITY_FOLDER_KEY)) Then
        ' The tests run from the largest offset down, so each range is caught before the smaller
        ' one, e.g. 3000000007 fails the time test and lands in the form branch for user 7.
        If folderKey >= 0 Then
          If folderKey > TIME_FOLDER_KEY Then
            If OverrideBlank(parms("showTime"), False, "") Then
              l.RemoveParameters()
              ' Recovers the user key from the folder key, e.g. 6000000042 - 6000000000 = 42.
              l.AddParameter("@UserKey", folderKey - TIME_FOLDER_KEY)
              l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
              l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
              addTable(l.ExecuteDataTable("spCalendarManagerGetTime"), "Tim_" & folderKey)
            End If
          ElseIf folderKey > FORM_FOLDER_KEY Then
            If OverrideBlank(parms("showForms"), False, "") Then
              l.RemoveParameters()
              l.AddParameter("@UserKey", folderKey - FORM_FOLDER_KEY)
              l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
              l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
              addTable(l.ExecuteDataTable("spCalendarManagerGetForms"), "Frm_" & folderKey)
            End If
          ElseIf folderKey > TASK_FOLDER_KEY Then
            If OverrideBlank(parms("showTasks"), False, "") Then
              l.RemoveParameters()
              l.AddParameter("@UserKey", folderKey - TASK_FOLDER_KEY)
              l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
              l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
              ' Both task filters default to False when blank and are passed as database booleans.
              l.AddParameter("@ExcludeCompletedTasks", DBBoolValue(OverrideBlank(parms("excludeCompletedTasks"), False, "")))
              l.AddParameter("@PredecessorsComplete", DBBoolValue(OverrideBlank(parms("completedPredOnly"), False, "")))
              addTable(l.ExecuteDataTable("spCalendarManagerGetTasks"), "Tsk_" & folderKey)
            End If
          ElseIf folderKey > ACTIVITY_FOLDER_KEY Then
            If OverrideBlank(parms("showActivities"), False, "") Then
              l.RemoveParameters()
              l.AddParameter("@UserKey", folderKey - ACTIVITY_FOLDER_KEY)
              ' Activities get both the owner of the folder and the logged-in user, while task,
              ' form and time folders pass only the owner.
              l.AddParameter("@LoggedUserKey", userKey)
              l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
              l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
              l.AddParameter("@ExcludeCompletedActivities", DBBoolValue(OverrideBlank(parms("excludeCompletedActivities"), False, "")))
              addTable(l.ExecuteDataTable("spCalendarManagerGetActivities"), "Act_" & folderKey)
            End If
          Else
            'determine if the folder is a pull calendar folder
            l.RemoveParameters()
            ' The function's result comes back through ReturnValue; a null result is treated as 0,
            ' meaning not a pull calendar.
            l.AddParameter("@CMFolderKey", folderKey)
            l.ExecNonQuery("dbo.fCMFolderIsPullCalendar")
            Dim isPullCalendar As Integer = OverrideNull(l.ReturnValue, 0)
            If isPullCalendar = 1 Then
              'return current calendar data for pull calendar folders
              addTable(getPullCalendar(folderKey, True, allowPartialDayBlockouts), "Cal_" & folderKey)
            Else
              l.RemoveParameters()
              l.AddParameter("@UserKey", userKey)
              l.AddParameter("@CompanyKey", companyKey)
              l.AddParameter("@CMFolderKey", folderKey)
              l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
              l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
              l.AddParameter("@IncludeAddresses", DBBoolValue(OverrideBlank(parms("includeAddresses"), False, "")))
              ' CheckTime is sent only on auto-refresh, with the timestamp the client got from a
              ' previous call.
              If autoRefresh Then l.AddParameter("@CheckTime", DBDateValue(parms("checkTime")))
              If blockOutOnly Then l.AddParameter("@BlockOutOnly", 1)
              If allowPartialDayBlockouts Then l.AddParameter("@AllowPartialDayBlockouts", 1)
              addTable(l.ExecuteDataTable("spCalendarManagerGetEvents"), "Cal_" & folderKey)
            End If
          End If
        Else
          'negative folders contain calendars a user has shared
          l.RemoveParameters()
          l.AddParameter("@UserKey", userKey)
          l.AddParameter("@CompanyKey", companyKey)
          ' The sign is flipped to get the real folder key, e.g. -15 queries folder 15 with
          ' @Resources set, while the table keeps the negative name Cal_-15 so it matches the
          ' client's entry.
          l.AddParameter("@CMFolderKey", folderKey * -1)
          l.AddParameter("@StartDate", SqlDbType.SmallDateTime, 16, parms("startDate"))
          l.AddParameter("@EndDate", SqlDbType.SmallDateTime, 16, parms("endDate"))
          l.AddParameter("@Resources", 1)
          If autoRefresh Then l.AddParameter("@CheckTime", DBDateValue(parms("checkTime")))
          addTable(l.ExecuteDataTable("spCalendarManagerGetEvents"), "Cal_" & folderKey)
        End If
      End If
    Next

    ' Reminder rows are for the current user only and are added once per request, not per folder.
    If OverrideBlank(parms("includeReminderData"), False, "") Then
      l.RemoveParameters()
      l.AddParameter("@UserKey", userKey)
      addTable(l.ExecuteDataTable("sptCalendarReminderGetForUser"), "Reminders")
    End If

    setEndTime()

    Return response

  End Function

  ''' <summary>
  ''' Asks the remote pull-calendar page for a folder's events and returns them as a DataTable, or
  ''' Nothing when returnDataTable is False, the reply is empty, or any step throws, since the outer
  ''' Catch swallows every error.
  ''' </summary>
  Public Function getPullCalendar(ByVal folderKey As Long, Optional returnDataTable As Boolean = True, Optional allowPartialDayBlockouts As Boolean = False) As DataTable
    Dim request = New ASObject
    request.Item("folderKey") = folderKey
    ' The same fixed user key goes into the request and into the auth token below, so the two
    ' match.
    request.Item("loggedUserKey") = -318
    request.Item("allowPartialDayBlockouts") = allowPartialDayBlockouts
    Dim s = New WJsonSerializer
    Try
      Dim server As String
      ' A localhost site uses the page at the address root; any other SiteID adds the platinum
      ' folder to the path.
      If TMSettings.SiteID = "localhost" Then
        server = EndsWith(TMSettings.WebPublicSiteAddress, "/") & "services/pullCalendarTM.aspx"
      Else
        server = EndsWith(TMSettings.WebPublicSiteAddress, "/") & "platinum/services/pullCalendarTM.aspx"
      End If
      ' The request object is serialized with ISO-style dates, prefixed with io=, encrypted into
      ' the QS argument, and an encrypted token for the current company is sent in the a argument.
      Dim url As String = server & "?QS=" & Encrypt("io=" & OverrideBlank(s.SerializeASObject(request, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"))) & "&a=" & getEncryptedAuthToken(-318, companyKey, 5)
      Dim rsp = ""
      ' One retry: if the first send throws, the same URL is sent once more, and a second failure
      ' falls to the outer Catch.
      Try
        rsp = CStr(HTTPService.Send(url))
      Catch
        rsp = CStr(HTTPService.Send(url))
      End Try

      If rsp.Length > 0 Then
        ' With returnDataTable False the remote call is still made, so the call still takes effect
        ' but nothing is parsed.
        If returnDataTable Then
          Return buildDataTable(s.DeserializeArray(rsp), folderKey)
        Else
          Return Nothing
        End If
      End If
    Catch
    End Try

    Return Nothing
  End Function

  ''' <summary>
  ''' Turns the deserialized pull-calendar events into rows with the same columns
  ''' spCalendarManagerGetEvents returns, so the client can treat pull and normal folders alike.
  ''' </summary>
  Private Function buildDataTable(ByVal events As Array, ByVal folderKey As Long) As DataTable
    Dim functions = New Functions(l)
    l.RemoveParameters()
    l.AddParameter("@UserKey", userKey)
    l.AddParameter("@CompanyKey", companyKey)
    l.AddParameter("@CMFolderKey", folderKey)
    l.AddParameter("@StartDate", Today)
    l.AddParameter("@EndDate", Today)
    ' TableStructureOnly asks the procedure for its column layout; the one row it returns is
    ' removed on the next step so only the layout is kept.
    l.AddParameter("@TableStructureOnly", 1)
    Dim projectRow, taskRow As DataRow
    Dim calendarEvents As DataTable = l.ExecuteDataTable("spCalendarManagerGetEvents")
    calendarEvents.Rows.RemoveAt(0)
    For Each evnt As ASObject In events
      ' Only events with a positive CalendarKey and a non-zero BlockOutOnSchedule become rows; all
      ' others are dropped.
      If OverrideBlank(evnt("CalendarKey"), 0, "") > 0 AndAlso OverrideBlank(evnt("BlockOutOnSchedule"), 0, "") <> 0 Then
        Dim dr = calendarEvents.NewRow
        dr("CalendarKey") = OverrideBlank(evnt("CalendarKey"), 0, "")
        dr("Subject") = OverrideBlank(evnt("Subject"))
        dr("Description") = OverrideBlank(evnt("Description"))
        dr("CompanyKey") = companyKey
        dr("Recurring") = OverrideBlank(evnt("Recurring"))
        dr("RecurringCount") = OverrideBlank(evnt("RecurringCount"), 0, "")
        ' Caps the value at Integer.MaxValue, so a reminder time of 3000000000 is stored as
        ' 2147483647.
        dr("ReminderTime") = Math.Min(Integer.MaxValue, OverrideBlank(evnt("ReminderTime"), 0, ""))
        dr("EventStart") = DBDateValue(evnt("EventStart"))
        dr("EventEnd") = DBDateValue(evnt("EventEnd"))
        dr("RecurringSettings") = OverrideBlank(evnt("RecurringSettings"))
        dr("RecurringEndType") = OverrideBlank(evnt("RecurringEndType"))
        dr("RecurringEndDate") = DBDateValue(evnt("RecurringEndDate"))
        dr("OriginalStart") = DBDateValue(evnt("OriginalStart"))
        dr("ParentKey") = OverrideBlank(evnt("ParentKey"), 0, "")
        dr("AllDayEvent") = OverrideBlank(evnt("AllDayEvent"), 0, "")
        dr("BlockOutOnSchedule") = OverrideBlank(evnt("BlockOutOnSchedule"), 0, "")
        dr("DateUpdated") = DBDateValue(evnt("DateUpdated"))
        dr("DateCreated") = DBDateValue(evnt("DateCreated"))
        dr("Sequence") = OverrideBlank(evnt("Sequence"), 0, "")
        ' Missing values fall back to the current user as organizer and to 35 as the time zone
        ' index.
        dr("OrganizerKey") = OverrideBlank(evnt("OrganizerKey"), userKey, "")
        dr("TimeZoneIndex") = OverrideBlank(evnt("TimeZoneIndex"), 35, "")
        dr("Sequence") = OverrideBlank(evnt("Sequence"), 0, "")
        dr("Freq") = OverrideBlank(evnt("Freq"))
        dr("Interval") = OverrideBlank(evnt("Interval"), 0, "")
        dr("BySetPos") = OverrideBlank(evnt("BySetPos"), 0, "")
        dr("ByMonthDay") = OverrideBlank(evnt("ByMonthDay"), 0, "")
        dr("ByMonth") = OverrideBlank(evnt("ByMonth"), 0, "")
        dr("Su") = OverrideBlank(evnt("Su"), 0, "")
        dr("Mo") = OverrideBlank(evnt("Mo"), 0, "")
        dr("Tu") = OverrideBlank(evnt("Tu"), 0, "")
        dr("We") = OverrideBlank(evnt("We"), 0, "")
        dr("Th") = OverrideBlank(evnt("Th"), 0, "")
        dr("Fr") = OverrideBlank(evnt("Fr"), 0, "")
        dr("Sa") = OverrideBlank(evnt("Sa"), 0, "")
        ' Pulled events are always viewable and never editable here, and are tied to the requested
        ' folder rather than any folder from the remote side.
        dr("CanView") = 1
        dr("CanEdit") = 0
        dr("DefaultCalendarColor") = OverrideBlank(evnt("DefaultCalendarColor"))
        dr("UID") = OverrideBlank(evnt("UID"))
        dr("CMFolderKey") = folderKey
        dr("IsPublicEvent") = OverrideBlank(evnt("IsPublicEvent"), 0, "")
        dr("IsVacation") = False
        dr("AuthorName") = OverrideBlank(evnt("AuthorName"))
        dr("Deleted") = OverrideBlank(evnt("Deleted"), 0, "")

        ' Project columns are filled only when the key is positive and GetProjectRow finds a row;
        ' otherwise they stay empty.
        If OverrideBlank(evnt("ProjectKey"), 0, "") > 0 Then
          projectRow = functions.GetProjectRow(evnt("ProjectKey"))
          If projectRow IsNot Nothing Then
            dr("ProjectKey") = evnt("ProjectKey")
            dr("ProjectNumber") = OverrideNull(projectRow("ProjectNumber"))
            dr("ProjectName") = OverrideNull(projectRow("ProjectName"))
          End If

          ' Task columns are only looked up inside the project branch, so a task key without a
          ' positive project key is ignored.
          If OverrideBlank(evnt("TaskKey"), 0, "") > 0 Then
            taskRow = functions.GetTaskRow(evnt("TaskKey"))
            If taskRow IsNot Nothing Then
              dr("BudgetTaskKey") = evnt("TaskKey")
              dr("BudgetTaskID") = OverrideNull(taskRow("TaskID"))
              dr("BudgetTaskName") = OverrideNull(taskRow("TaskName"))
            End If
          End If
        End If

        calendarEvents.Rows.Add(dr)
      End If
    Next

    Return calendarEvents
  End Function

  ''' <summary>
  ''' Passing -1 (the default) means the current user; the procedure's return value is the default
  ''' folder key, with null read as 0.
  ''' </summary>
  Public Function getUserDefaultCalendar(Optional ByVal userKey As Long = -1) As Long
    If userKey = -1 Then userKey = Me.userKey
    l.RemoveParameters()
    l.AddParameter("@UserKey", userKey)
    l.ExecNonQuery("spCalendarManagerEnsureUserDefaultCalendar")
    Return OverrideNull(l.ReturnValue, 0)
  End Function

  ''' <summary>
  ''' Returns the calendar list for a user, a distribution group or a resource, chosen by the entity
  ''' field, plus the user's default folder key when one exists.
  ''' </summary>
  Public Overridable Function getAvailableCalendarList(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    'ensure the user has a default calendar, and return the key
    Dim defaultCalendarKey As Long = getUserDefaultCalendar()
    ' defaultFolderKey is left out of the response when the procedure gives 0 or less.
    If defaultCalendarKey > 0 Then response("defaultFolderKey") = defaultCalendarKey

    ' A blank entity counts as user; any entity other than user, group or resource adds no table.
    Select Case OverrideBlank(parms("entity"), "user")
      Case "user", "group"
        'setting the connection to autoclose false allows us to call two seperate procedures without
        'opening and closing the connection on each call--thus saving on network traffic
        'doing the reverse will cause the create table to fail in SQL 2005.
        l.AutoCloseConnection = False
        ' The temporary table lives only for this connection's session, so the procedure that
        ' follows must run before the connection is closed; its columns have to match what that
        ' procedure uses.
        Dim cmdText As String = "CREATE TABLE #tAvailableCalendars"
        cmdText &= " (Section varchar(50) NULL,"
        cmdText &= " UserName varchar(200) NULL,"
        cmdText &= " CMFolderKey bigint NULL,"
        cmdText &= " FolderName varchar(200) NULL,"
        cmdText &= " UserKey int NULL,"
        cmdText &= " UserID varchar(100) NULL,"
        cmdText &= " Color varchar(50) NULL,"
        cmdText &= " SyncFolderKey int NULL,"
        cmdText &= " SyncDirection smallint NULL,"
        cmdText &= " IsDefault tinyint NULL,"
        cmdText &= " IncludeInSync tinyint NULL,"
        cmdText &= " CanAdd tinyint NULL,"
        cmdText &= " GroupKey int NULL,"
        cmdText &= " GroupName varchar(200) NULL,"
        cmdText &= " BlockoutAttendees tinyint NULL,"
        cmdText &= " GoogleUserID varchar(100) NULL,"
        cmdText &= " GooglePassword varchar(250) NULL,"
        cmdText &= " GoogleSyncDirection smallint NULL,"
        cmdText &= " GoogleSyncFolderKey int NULL,"
        cmdText &= " GoogleSyncFolderName varchar(500) NULL,"
        cmdText &= " GoogleAPIVersion tinyint NULL,"
        cmdText &= " GoogleClientID varchar(2000) NULL,"
        cmdText &= " GoogleClientSecret varchar(2000) NULL,"
        cmdText &= " GoogleRedirectURI varchar(250) NULL,"
        cmdText &= " GoogleAccessCode varchar(2000) NULL,"
        cmdText &= " GoogleRefreshToken varchar(2000) NULL,"
        cmdText &= " FolderID varchar(6000) NULL,"
        cmdText &= " GoogleLastSync datetime NULL,"
        cmdText &= " GoogleCalDAVEnabled tinyint NULL)"
        l.RemoveParameters()
        l.ExecNonQuery(CommandType.Text, cmdText)

        'get available calendar list for user or group
        If OverrideBlank(parms("entity")) = "group" Then
          l.RemoveParameters()
          l.AddParameter("@DistributionGroupKey", OverrideBlank(parms("entityKey"), 0, ""))
          addTable(l.ExecuteDataTable("spCalendarManagerGetGroupCalendar"), "table")
        Else
          l.RemoveParameters()
          ' A blank entityKey means the current user, and each include flag defaults to 1, so
          ' everything is listed unless the client turns it off.
          l.AddParameter("@UserKey", OverrideBlank(parms("entityKey"), userKey, ""))
          l.AddParameter("@IncludeOtherUserCalendars", OverrideBlank(parms("includeOtherUserCalendars"), 1, ""))
          l.AddParameter("@IncludePersonalCalendars", OverrideBlank(parms("includePersonalCalendars"), 1, ""))
          l.AddParameter("@IncludePublicCalendars", OverrideBlank(parms("includePublicCalendars"), 1, ""))
          l.AddParameter("@IncludePublicBlockoutAttendeeCalendars", OverrideBlank(parms("includePublicBlockoutAttendeeCalendars"), 1, ""))
          l.AddParameter("@GroupBy", OverrideBlank(parms("groupBy"), 0, ""))
          addTable(l.ExecuteDataTable("spCalendarManagerGetAvailableCalendars"), "table")
        End If
        ' Restores automatic closing once both steps have run; the resource branch never changes
        ' it.
        l.AutoCloseConnection = True
      ' Resources need no temporary table, so this branch keeps the default connection handling.
      Case "resource"
        l.RemoveParameters()
        l.AddParameter("@CalendarResourceKey", OverrideBlank(parms("entityKey"), 0, ""))
        addTable(l.ExecuteDataTable("spCalendarManagerGetResourceCalendar"), "table")
    End Select

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Loads an event with its attendees and, unless abbreviated, its managers, links and
  ''' attachments, then works out the user's edit level and folders for it.
  ''' </summary>
  Public Function getEvent(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    Dim calendarKey As Long = OverrideBlank(parms("calendarKey"), 0, "")

    ' userKey is replaced for the rest of this request, so the rights check and getUserCalendars
    ' below act for the given user.
    userKey = OverrideBlank(parms("userKey"), userKey, "")

    If Not OverrideBlank(parms("newEvent"), False, "") Then
      l.RemoveParameters()
      l.AddParameter("@CalendarKey", calendarKey)
      l.AddParameter("@UID", OverrideBlank(parms("UID")))
      ' A blank CMFolderKey becomes -1 before DBValue is applied.
      l.AddParameter("@CMFolderKey", DBValue(OverrideBlank(parms("CMFolderKey"), -1, ""), -1))
      l.AddParameter("@ParentOnly", OverrideBlank(parms("parentOnly"), 0, ""))
      Dim dt As DataTable = l.ExecuteDataTable("spCalendarManagerGetEvent")
      ' When a UID is given and a row is found, calendarKey is replaced by that row's key, so
      ' every later query in this method uses the event found by UID.
      If l.Populated And OverrideBlank(parms("UID")).Length > 0 Then
        If dt.Rows.Count > 0 Then
          calendarKey = OverrideNull(dt.Rows(0)("CalendarKey"), 0)
        End If
      End If
      addTable(dt, "table")
    End If

    If Not OverrideBlank(parms("abbreviated"), False, "") Then
      l.RemoveParameters()
      l.AddParameter("@UserKey", userKey)
      l.AddParameter("@CalendarKey", calendarKey)
      addTable(l.ExecuteDataTable("spCalendarManagerGetManageUsers"), "manageList")

      l.RemoveParameters()
      l.AddParameter("@CalendarKey", calendarKey)
      addTable(l.ExecuteDataTable("spCalendarManagerGetEventLinks"), "links")

      l.RemoveParameters()
      l.AddParameter("@AssociatedEntity", "Calendar")
      l.AddParameter("@EntityKey", calendarKey)
      addTable(l.ExecuteDataTable("sptAttachmentGetEntityList"), "attachments")
    End If

    ' Attendees are always loaded, even for new or abbreviated requests; a new event uses the
    ' incoming calendarKey, which defaults to 0.
    addTable(getEventAttendees(calendarKey), "attendees")

    ' A new event is always editable by its creator, so the rights procedure is skipped.
    If OverrideBlank(parms("newEvent"), False, "") Then
      response("editLevel") = EVENT_EDIT_LEVEL_EDIT
    Else
      l.RemoveParameters()
      l.AddParameter("@CalendarKey", calendarKey)
      l.AddParameter("@UserKey", userKey)
      ' All of these outputs are read below before any call that resets parameters.
      l.AddParameter("@CanView", SqlDbType.TinyInt, ParameterDirection.Output)
      l.AddParameter("@CanEdit", SqlDbType.TinyInt, ParameterDirection.Output)
      l.AddParameter("@IsPublic", SqlDbType.TinyInt, ParameterDirection.Output)
      l.AddParameter("@ActualFolderName", SqlDbType.VarChar, ParameterDirection.Output, 200)
      l.AddParameter("@UserCMFolderKey", SqlDbType.Int, ParameterDirection.Output)
      l.AddParameter("@UserFolderName", SqlDbType.VarChar, ParameterDirection.Output, 200)
      l.AddParameter("@OrganizerKey", SqlDbType.Int, ParameterDirection.Output)
      l.AddParameter("@AttendeeStatus", SqlDbType.SmallInt, ParameterDirection.Output)
      l.AddParameter("@AttendeeComments", SqlDbType.VarChar, ParameterDirection.Output, 500)
      l.AddParameter("@OrganizerFolderKey", SqlDbType.Int, ParameterDirection.Output)
      l.ExecNonQuery("spCalendarManagerGetEventRights")
      ' Edit wins over view: CanEdit 1 gives EDIT whatever CanView is, otherwise CanView 1 gives
      ' VIEW, and anything else, including null, gives NONE.
      If OverrideNull(l.GetParameterValue("@CanEdit"), 0) = 1 Then
        response("editLevel") = EVENT_EDIT_LEVEL_EDIT
      Else
        If OverrideNull(l.GetParameterValue("@CanView"), 0) = 1 Then
          response("editLevel") = EVENT_EDIT_LEVEL_VIEW
        Else
          response("editLevel") = EVENT_EDIT_LEVEL_NONE
        End If
      End If
      response("isPublic") = OverrideNull(l.GetParameterValue("@IsPublic"), 0) = 1
      response("actualFolderName") = OverrideNull(l.GetParameterValue("@ActualFolderName"))
      response("userCMFolderKey") = OverrideNull(l.GetParameterValue("@UserCMFolderKey"), 0)
      response("userFolderName") = OverrideNull(l.GetParameterValue("@UserFolderName"))
      response("attendeeStatus") = OverrideNull(l.GetParameterValue("@AttendeeStatus"), 0)
      response("attendeeComments") = OverrideNull(l.GetParameterValue("@AttendeeComments"))
      response("organizerFolderKey") = OverrideNull(l.GetParameterValue("@OrganizerFolderKey"), 0)

      ' @OrganizerKey is read as the argument before getOrganizerCalendars resets the parameters,
      ' so this order must stay.
      addTable(getOrganizerCalendars(OverrideNull(l.GetParameterValue("@OrganizerKey"), 0), calendarKey), "organizerCalendars")
      addTable(getUserCalendars(), "userCalendars")
    End If

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Request form of the private getOrganizerCalendars; blank keys become 0 and the current user's
  ''' calendars are added only when includeUserCalendar is set.
  ''' </summary>
  Public Function getOrganizerCalendars(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    addTable(getOrganizerCalendars(OverrideBlank(parms("organizerKey"), 0, ""), OverrideBlank(parms("calendarKey"), 0, "")), "organizerCalendars")

    If OverrideBlank(parms("includeUserCalendar"), False, "") Then
      addTable(getUserCalendars(), "userCalendars")
    End If

    setEndTime()
    Return response
  End Function

  Public Function getUserCalendars(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    addTable(getUserCalendars(), "userCalendars")

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Saves the recurrence rule of one event from the recur object, then marks its attendees as not
  ''' yet notified.
  ''' </summary>
  Public Function updateRecurrence(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response
    ' A blank application stops the update and records an error through validateApplicationParm.
    If Not validateApplicationParm(parms("application")) Then
      Return response
    End If

    Dim calendar As ASObject = parms("recur")
    Dim calendarKey As Long = OverrideBlank(calendar("CalendarKey"), 0, "")
    l.RemoveParameters()
    l.AddParameter("@CalendarKey", calendarKey)
    l.AddParameter("@UserKey", userKey)
    l.AddParameter("@Recurring", OverrideBlank(calendar("Recurring"), 0, ""))
    l.AddParameter("@RecurringEndType", OverrideBlank(calendar("RecurringEndType")))
    l.AddParameter("@RecurringCount", OverrideBlank(calendar("RecurringCount"), 0, ""))
    l.AddParameter("@RecurringEndDate", DBDateValue(calendar("RecurringEndDate")))
    l.AddParameter("@Freq", OverrideBlank(calendar("Freq")))
    l.AddParameter("@Interval", OverrideBlank(calendar("Interval"), 0, ""))
    l.AddParameter("@BySetPos", OverrideBlank(calendar("BySetPos"), 0, ""))
    l.AddParameter("@ByMonthDay", OverrideBlank(calendar("ByMonthDay"), 0, ""))
    l.AddParameter("@ByMonth", OverrideBlank(calendar("ByMonth"), 0, ""))
    l.AddParameter("@Su", OverrideBlank(calendar("Su"), 0, ""))
    l.AddParameter("@Mo", OverrideBlank(calendar("Mo"), 0, ""))
    l.AddParameter("@Tu", OverrideBlank(calendar("Tu"), 0, ""))
    l.AddParameter("@We", OverrideBlank(calendar("We"), 0, ""))
    l.AddParameter("@Th", OverrideBlank(calendar("Th"), 0, ""))
    l.AddParameter("@Fr", OverrideBlank(calendar("Fr"), 0, ""))
    l.AddParameter("@Sa", OverrideBlank(calendar("Sa"), 0, ""))
    l.AddParameter("@Application", DBValue(OverrideBlank(parms("application"))))
    l.ExecNonQuery("spCalendarManagerUpdateRecurrence")

    'Clear sent status if assignments remain; it is possible the last instance was removed so if assignments remain then a reminder needs to be sent
    Dim commandText As String = "Update tCalendarAttendee Set NoticeSent = NULL Where CalendarKey = " & calendarKey
    ' Runs after the procedure and clears NoticeSent on every attendee row of the event, whatever
    ' its entity.
    l.ExecNonQuery(CommandType.Text, commandText)

    setEndTime()
    Return response

  End Function

  Public Function getAttendees(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    addTable(getEventAttendees(OverrideBlank(parms("calendarKey"), 0, "")), "table")

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Updates an activity's date and times, then returns the first table of its detail so the client
  ''' sees the saved values.
  ''' </summary>
  Public Function updateActivity(ByVal request As ASObject) As ASObject

    If Not initRequest(request) Then Return response

    l.RemoveParameters()
    l.AddParameter("@ActivityKey", OverrideBlank(parms("activityKey"), 0, ""))
    l.AddParameter("@UserKey", userKey)
    l.AddParameter("@ActivityDate", DBDateValue(parms("activityDate")))
    l.AddParameter("@StartTime", DBDateValue(parms("startTime")))
    l.AddParameter("@EndTime", DBDateValue(parms("endTime")))
    l.ExecNonQuery("spCalendarManagerUpdateActivity")

    l.RemoveParameters()
    l.AddParameter("@ActivityKey", OverrideBlank(parms("activityKey"), 0, ""))
    Dim ds As DataSet = l.ExecuteDataset("sptActivityGetDetail")
    addTable(ds.Tables(0), "table")

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Makes a folder the user's default and marks it for sync; a blank or non-positive CMFolderKey
  ''' changes nothing.
  ''' </summary>
  Public Function updateDefaultCalendar(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    Dim folderKey As Long = OverrideBlank(parms("CMFolderKey"), 0, "")
    If folderKey > 0 Then
      Dim cmdText As String = "UPDATE tUser SET DefaultCMFolderKey = " & folderKey.ToString() & " WHERE UserKey = " & OverrideBlank(parms("userKey"), userKey, "").ToString()
      l.RemoveParameters()
      l.ExecNonQuery(CommandType.Text, cmdText)

      'update include in sync in case it's originated from the mobile app
      l.RemoveParameters()
      ' The folder key is passed as received, while the user key falls back to the current user
      ' when blank.
      l.AddParameter("@CMFolderKey", parms("CMFolderKey"))
      l.AddParameter("@UserKey", OverrideBlank(parms("userKey"), userKey, ""))
      l.AddParameter("@IncludeInSync", 1)
      l.ExecNonQuery("sptCMFolderIncludeInSyncUpdate")
    End If

    setEndTime()
    Return response
  End Function

  ''' <summary>
  ''' Lists users of the selected distribution groups who are not already organizer or attendee on
  ''' the event, sorted by name.
  ''' </summary>
  Public Function getDistributionGroupUsers(ByVal request As ASObject) As ASObject

    If Not initRequest(request) Then Return response

    Dim currentUsers As String = ""
    Dim currentList As Array = CType(parms("currentList"), Array)
    If currentList IsNot Nothing Then
      If currentList.Length > 0 Then
        Dim usersList = New ArrayList
        Dim thisEntity As String
        ' Only Organizer and Attendee entries are excluded, e.g. Organizer 5, Attendee 7 and
        ' Resource 9 give "5,7".
        For i As Integer = 0 To currentList.Length - 1
          thisEntity = OverrideBlank(currentList(i)("Entity"))
          If thisEntity = "Organizer" Or thisEntity = "Attendee" Then
            usersList.Add(OverrideBlank(currentList(i)("EntityKey"), 0, "").ToString())
          End If
        Next
        Dim users As String() = CType(usersList.ToArray(GetType(String)), String())
        currentUsers = String.Join(",", users)
      End If
    End If

    Dim groups As Array = CType(parms("selectedGroups"), Array)
    If groups IsNot Nothing Then
      If groups.Length > 0 Then
        Dim groupsList = New ArrayList
        For i As Integer = 0 To groups.Length - 1
          ' A blank group key becomes 0, so a group entry without a key still adds "0" to the
          ' list.
          groupsList.Add(OverrideBlank(groups(i)("DistributionGroupKey"), 0, "").ToString())
        Next
        Dim selectedGroups As String() = CType(groupsList.ToArray(GetType(String)), String())
        Dim selectedGroupsString = String.Join(",", selectedGroups)

        ' Without a selected group no query runs and no table is returned.
        If selectedGroupsString.Length > 0 Then
          Dim commandText As String = "SELECT DISTINCT u.UserKey, u.UserName, u.Phone1, u.Email"
          commandText &= " FROM tDistributionGroupUser dgu (nolock)"
          commandText &= " INNER JOIN tDistributionGroup dg (nolock) ON dgu.DistributionGroupKey = dg.DistributionGroupKey"
          commandText &= " INNER JOIN vUserName u (nolock) ON dgu.UserKey = u.UserKey"
          commandText &= " WHERE dgu.DistributionGroupKey IN (" & selectedGroupsString & ")"
          If currentUsers.Length > 0 Then
            ' The exclusion is added only when there are current users, so an empty list never
            ' produces NOT IN ().
            commandText &= " AND u.UserKey NOT IN (" & currentUsers & ")"
          End If
          commandText &= " ORDER BY u.UserName"

          l.RemoveParameters()
          addTable(l.ExecuteDataTable(CommandType.Text, commandText), "table")

        End If
      End If
    End If

    setEndTime()
    Return response

  End Function

  ''' <summary>
  ''' Returns the calendar key for a UID, or 0 when nothing is found or the key is null.
  ''' </summary>
  Public Overloads Function getCalendarKeyByUID(ByVal UID As String) As Long
    l.RemoveParameters()
    l.AddParameter("@UID", UID)
    Dim dr As DataRow = l.ExecuteDataRow("sptCalendarGetByUID")
    If l.Populated Then
      Return OverrideNull(dr("CalendarKey"), 0)
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Uses the same procedure as getCalendarKeyByUID but narrows by parent key and, unless -1 is
  ''' given, by folder; returns Nothing when no rows come back.
  ''' </summary>
  Public Overloads Function getCalendarKeysByUIDAndParentKey(ByVal UID As String, ByVal parentKey As Long, Optional ByVal CMFolderKey As Long = -1) As DataView
    l.RemoveParameters()
    l.AddParameter("@UID", UID)
    l.AddParameter("@ParentKey", parentKey)
    l.AddParameter("@CMFolderKey", DBValue(CMFolderKey, -1))
    Dim dv As DataView = l.ExecuteDataView("sptCalendarGetByUID")
    If l.Populated Then
      Return dv
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Returns the activity key for a UID, or 0 when nothing is found or the key is null.
  ''' </summary>
  Public Overloads Function getActivityKeyByUID(ByVal UID As String) As Long
    l.RemoveParameters()
    l.AddParameter("@UID", UID)
    Dim dr As DataRow = l.ExecuteDataRow("sptActivityGetByUID")
    If l.Populated Then
      Return OverrideNull(dr("ActivityKey"), 0)
    Else
      Return 0
    End If
  End Function

  ''' <summary>
  ''' Finds the instance of a recurring event whose original start matches, returning Nothing when
  ''' there is none.
  ''' </summary>
  Public Function getCalendarByParentOriginalStart(ByVal parentKey As Long, ByVal originalStart As DateTime) As DataRow
    l.RemoveParameters()
    l.AddParameter("@ParentKey", parentKey)
    l.AddParameter("@OriginalStart", DBDateValue(originalStart))
    Dim dr As DataRow = l.ExecuteDataRow("spCalendarManagerGetEventByParentOriginalStart")
    If l.Populated Then
      Return dr
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Shared by getEvent and getAttendees so both return attendees from the same procedure.
  ''' </summary>
  Private Function getEventAttendees(ByVal calendarKey As Long) As DataTable

    l.RemoveParameters()
    l.AddParameter("@CalendarKey", calendarKey)
    Return l.ExecuteDataTable("spCalendarManagerGetEventAttendees")

  End Function

  ''' <summary>
  ''' Writes an event's attendee list by inserting each entry per kind, asking the cleanup procedure
  ''' to keep only the listed keys per kind, and then setting or clearing NoticeSent for organizers
  ''' and attendees from DisplaySent.
  ''' </summary>
  Private Sub updateAttendees(ByVal calendarKey As Long, ByVal attendees As Array, ByVal eventDirty As Boolean)
    ' Each key list starts with 0 so the cleanup always gets a non-empty list; with no groups, "0"
    ' is passed for groups.
    Dim attendeeKeys As String = "0"
    Dim resourceKeys As String = "0"
    Dim groupKeys As String = "0"
    Dim commandText As String = ""

    'split out attendees by type
    Dim entity As String, entityKey As Long, status As Short, i As Short
    Dim displaySent As Short

    ' The trailing commas are trimmed after the loops, e.g. "0,5,8," becomes "0,5,8", and a list
    ' with no keys becomes "0".
    Dim sentAttendees As String = "0,"
    Dim unsentAttendees As String = "0,"

    If attendees Is Nothing Then Return

    'process organizers first so they will be flagged as reminder sent
    For i = 0 To attendees.Length - 1
      entity = attendees(i)("Entity")
      entityKey = attendees(i)("EntityKey")
      status = attendees(i)("Status")
      displaySent = OverrideBlank(attendees(i)("DisplaySent"), 0, "")
      If entity = "Organizer" Then
        attendeeKeys &= "," & entityKey
        If displaySent = 1 Then
          sentAttendees &= entityKey & ","
        End If
        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@EntityKey", entityKey)
        l.AddParameter("@Entity", entity)
        l.AddParameter("@Status", status)
        l.ExecNonQuery("sptCalendarAttendeeInsert")
      End If
    Next

    ' Groups are inserted but take no part in NoticeSent handling.
    For i = 0 To attendees.Length - 1
      entity = attendees(i)("Entity")
      entityKey = attendees(i)("EntityKey")
      If entity = "Group" Then
        groupKeys &= "," & entityKey
        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@EntityKey", entityKey)
        l.AddParameter("@Entity", entity)
        l.AddParameter("@Status", status)
        l.ExecNonQuery("sptCalendarAttendeeInsert")
      End If
    Next

    'Process users
    For i = 0 To attendees.Length - 1
      entity = attendees(i)("Entity")
      entityKey = attendees(i)("EntityKey")
      status = attendees(i)("Status")
      displaySent = OverrideNull(attendees(i)("DisplaySent"), 0)
      If entity = "Attendee" Then

        attendeeKeys &= "," & entityKey

        If displaySent = 1 Then
          sentAttendees &= entityKey & ","
        Else
          unsentAttendees &= entityKey & ","
        End If

        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@EntityKey", entityKey)
        l.AddParameter("@Entity", entity)
        l.AddParameter("@Status", status)
        l.ExecNonQuery("sptCalendarAttendeeInsert")
      End If
    Next

    ' Resources are inserted and cleaned up but take no part in NoticeSent handling.
    For i = 0 To attendees.Length - 1
      entity = attendees(i)("Entity")
      entityKey = attendees(i)("EntityKey")
      status = attendees(i)("Status")
      If entity = "Resource" Then
        resourceKeys &= "," & entityKey
        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@EntityKey", entityKey)
        l.AddParameter("@Entity", entity)
        l.AddParameter("@Status", status)
        l.ExecNonQuery("sptCalendarAttendeeInsert")
      End If
    Next

    ' One cleanup per kind, each given the keys just inserted for that kind, so the list passed is
    ' the whole set of that kind to keep.
    l.RemoveParameters()
    l.AddParameter("@CalendarKey", calendarKey)
    l.AddParameter("@Entity", "Group")
    l.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, groupKeys)
    l.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

    l.RemoveParameters()
    l.AddParameter("@CalendarKey", calendarKey)
    l.AddParameter("@Entity", "Attendee")
    l.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, attendeeKeys)
    l.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

    l.RemoveParameters()
    l.AddParameter("@CalendarKey", calendarKey)
    l.AddParameter("@Entity", "Resource")
    l.AddParameter("@EntityKeys", SqlDbType.VarChar, 8000, resourceKeys)
    l.ExecNonQuery("sptCalendarAttendeeInsertCleanup")

    l.RemoveParameters()

    ' Drops the last comma added by the loops so the lists can go straight into IN (...).
    sentAttendees = sentAttendees.Substring(0, sentAttendees.Length - 1)
    unsentAttendees = unsentAttendees.Substring(0, unsentAttendees.Length - 1)

    'set reminder sent flag for attendees that have been added as part of top level blockout
    commandText = "Update tCalendarAttendee Set NoticeSent = 1 Where CalendarKey = " & calendarKey & " and Entity in ('Attendee','Organizer') and EntityKey in (" & sentAttendees & ")"
    ' Sent keys are marked first and unsent keys cleared next; the two lists never share a key
    ' other than the seed 0.
    l.ExecNonQuery(CommandType.Text, commandText)

    'Clear sent status if assignments have been removed; it is possible the last instance was removed so if assignments remain then a reminder needs to be sent
    commandText = "Update tCalendarAttendee Set NoticeSent = NULL Where CalendarKey = " & calendarKey & " and Entity in ('Attendee','Organizer') and EntityKey in (" & unsentAttendees & ")"
    l.ExecNonQuery(CommandType.Text, commandText)


  End Sub

  ''' <summary>
  ''' Applies the client's link changes for one event from parms("links"), inserting each item in
  ''' insertedItems and then deleting each item in deletedItems.
  ''' </summary>
  Private Sub updateLinks(ByVal calendarKey As Long)

    Dim thisLink As ASObject

    Dim links As ASObject = parms("links")
    If links Is Nothing Then Return

    ' Deleted items are only read inside this test, so they are handled only when insertedItems is
    ' present.
    Dim items As Array = CType(links("insertedItems"), Array)

    If items IsNot Nothing Then
      Dim i As Long = 0
      Do While i <= items.Length - 1
        thisLink = items(i)

        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@Entity", thisLink("Entity"))
        l.AddParameter("@EntityKey", thisLink("EntityKey"))
        l.AddParameter("@Action", "insert")
        l.ExecNonQuery("sptCalendarLinkUpdate")

        i += 1
      Loop

      items = CType(links("deletedItems"), Array)

      Dim j As Long = 0
      Do While j <= items.Length - 1
        thisLink = items(j)

        l.RemoveParameters()
        l.AddParameter("@CalendarKey", calendarKey)
        l.AddParameter("@Entity", thisLink("Entity"))
        l.AddParameter("@EntityKey", thisLink("EntityKey"))
        l.AddParameter("@Action", "delete")
        l.ExecNonQuery("sptCalendarLinkUpdate")

        j += 1
      Loop

    End If

  End Sub

  ''' <summary>
  ''' Builds an HTML address with &lt;br&gt; between lines, e.g. Line1, Line2, City, ST and 12345
  ''' give "Line1&lt;br&gt;Line2&lt;br&gt;City, ST 12345"; a blank Address1 returns "" whatever the
  ''' other fields hold.
  ''' </summary>
  Private Function FormatAddress(ByVal row As DataRow) As String
    If OverrideNull(row("Address1")).Length = 0 Then
      Return ""
    Else
      'Street
      Dim street = OverrideNull(row("Address1"))
      If Len(OverrideNull(row("Address2"))) > 0 Then
        street &= "<br>" & OverrideNull(row("Address2"))
      End If
      If Len(OverrideNull(row("Address3"))) > 0 Then
        street &= "<br>" & OverrideNull(row("Address3"))
      End If

      ' City, state and postal code are always added once Address1 is present, even when they are
      ' blank.
      street &= "<br>" & OverrideNull(row("City")) & ", " & OverrideNull(row("State")) & " " & OverrideNull(row("PostalCode"))

      Return street
    End If
  End Function


  ''' <summary>
  ''' Uses the userKey field, which getEvent may have replaced for the current request.
  ''' </summary>
  Private Function getOrganizerCalendars(ByVal organizerKey As Long, ByVal calendarKey As Long) As DataTable
    l.RemoveParameters()
    l.AddParameter("@OrganizerKey", organizerKey)
    l.AddParameter("@UserKey", userKey)
    l.AddParameter("@CalendarKey", calendarKey)
    Return l.ExecuteDataTable("spCalendarManagerGetOrganizerCalendars")
  End Function

  ''' <summary>
  ''' Uses the userKey field, which getEvent may have replaced for the current request.
  ''' </summary>
  Private Function getUserCalendars() As DataTable
    l.RemoveParameters()
    l.AddParameter("@UserKey", userKey)
    Return l.ExecuteDataTable("spCalendarManagerGetUserCalendars")
  End Function

  ''' <summary>
  ''' Returns False and records an error when the application name is blank; callers return at once
  ''' in that case.
  ''' </summary>
  Private Function validateApplicationParm(ByVal application As String) As Boolean
    If OverrideBlank(application).Length = 0 Then
      appendError("Application parameter is not set")
      Return False
    End If
    Return True
  End Function

  ''' <summary>
  ''' Returns one company's name, default address and contact details, plus a flag showing whether
  ''' the given contact belongs to it.
  ''' </summary>
  Public Function getCompanyData(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    ' These locals hide the class fields of the same names for the rest of this method.
    Dim userKey As Long = OverrideBlank(parms("contactUserKey"), 0, "")
    Dim companyKey As Long = OverrideBlank(parms("companyKey"), 0, "")
    ' ContactValid is 1 when the contact user belongs to the company and NULL otherwise; the left
    ' join still returns the company when it has no default address.
    Dim commandText As String = "Select c.CompanyKey,c.CompanyName,a.Address1,a.Address2,a.Address3,a.City,a.State,a.Country,a.PostalCode,c.Phone,c.Fax,c.WebSite,(select 1 from tUser where UserKey = " & userKey & " and CompanyKey = " & companyKey & ") as ContactValid" &
    " from tCompany c (nolock) left join tAddress a (nolock) on c.DefaultAddressKey = a.AddressKey where c.CompanyKey = " & companyKey

    l.RemoveParameters()
    addTable(l.ExecuteDataTable(CommandType.Text, commandText), "table")

    Return setResponse()
  End Function

  ''' <summary>
  ''' Lists active opportunities for the current company linked to one contact company, ordered by
  ''' subject.
  ''' </summary>
  Public Function checkForOpps(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response
    Dim contactCompanyKey As Long = OverrideBlank(parms("contactCompanyKey"), 0, "")
    Dim viewOtherOppRight As Boolean = OverrideBlank(parms("viewOtherOppRight"), False, "")
    Dim asUserKey As Long = OverrideBlank(parms("asUserKey"), 0, "")

    Dim commandText As String = "Select 'Opportunity' as Type, 'tLead' as Entity, l.LeadKey as EntityKey, l.Subject as LinkDescription" & _
    " from tLead l (nolock) inner join tLeadStatus ls (nolock) on l.LeadStatusKey = ls.LeadStatusKey "
    ' companyKey here is the class field, not a request value, while contactCompanyKey comes from
    ' the request.
    commandText &= " Where ls.Active = 1 AND l.CompanyKey = " & companyKey
    commandText &= " AND l.ContactCompanyKey = " & contactCompanyKey
    ' Without the right to view other users' opportunities, only those managed by asUserKey are
    ' listed.
    If Not viewOtherOppRight Then commandText &= " AND AccountManagerKey = " & asUserKey

    commandText &= " Order By Subject"

    l.RemoveParameters()
    addTable(l.ExecuteDataTable(CommandType.Text, commandText), "table")

    Return setResponse()
  End Function

  ''' <summary>
  ''' Searches projects (area 1), companies (area 2) or opportunities (area 3) by text and returns
  ''' rows shaped as links with Type, Entity, EntityKey and LinkDescription.
  ''' </summary>
  Public Function linkSearch(ByVal request As ASObject) As ASObject
    If Not initRequest(request) Then Return response

    Dim area As Integer = OverrideBlank(parms("area"), 0, "")
    ' The text is passed through DBSafe and upper-cased once, then matched against UPPER(...)
    ' columns, so those matches ignore case.
    Dim searchText As String = DBSafe(OverrideBlank(parms("searchText"))).ToUpper
    Dim viewOtherCompaniesRight As Boolean = OverrideBlank(parms("viewOtherCompaniesRight"), False, "")
    Dim viewOtherOppRight As Boolean = OverrideBlank(parms("viewOtherOppRight"), False, "")
    Dim folderKeyValue As Long
    ' Keeps only entries that parse as Long and writes them back as plain numbers, e.g. "12,abc,7"
    ' becomes "12,7".
    Dim oppFolderKeys As String = String.Join(",", OverrideBlank(parms("oppFolderKeys")).Split(","c).Where(Function(key) Long.TryParse(key, folderKeyValue)).Select(Function(key) Long.Parse(key).ToString()))

    Dim commandText As String = ""

    Select Case area
      Case 1
        commandText = "Select 'Project' as Type, 'tProject' as Entity, p.ProjectKey as EntityKey, p.ProjectNumber + ' ' + p.ProjectName as LinkDescription, p.ClientKey, c.CompanyName, p.BillingContact, u.FirstName + ' ' + u.LastName as PrimaryContactName" & _
        " from tProject p (nolock) inner join tAssignment a (nolock) on p.ProjectKey = a.ProjectKey" & _
        " left outer join tCompany c (nolock) on p.ClientKey = c.CompanyKey" & _
        " left outer join tUser u (nolock) on p.BillingContact = u.UserKey"
        ' Only active projects of the company that the current user is assigned to are searched.
        commandText &= " Where p.Active = 1 AND p.CompanyKey = " & companyKey & " AND a.UserKey = " & userKey
        commandText &= " AND ( UPPER(ProjectNumber) like '%" & searchText & "%' "
        commandText &= " OR UPPER(ProjectName) like '%" & searchText & "%' "
        commandText &= " OR UPPER(c.CompanyName) like '%" & searchText & "%' "
        ' Description is compared with the text before upper-casing, so this one test follows the
        ' database's own case rules.
        commandText &= " OR Description like '%" & DBSafe(OverrideBlank(parms("searchText"))) & "%' )"
        commandText &= " Order By c.CompanyName, p.ProjectNumber"
      Case 2
        commandText = "Select 'Company' as Type, 'tCompany' as Entity, CompanyKey as EntityKey, CompanyName as LinkDescription" & _
        " from tCompany (nolock) Where Active = 1 and OwnerCompanyKey = " & companyKey
        ' Without the right to view other companies, only companies managed by the current user
        ' are listed.
        If Not viewOtherCompaniesRight Then commandText &= " AND AccountManagerKey = " & userKey
        commandText &= " AND UPPER(CompanyName) like '%" & searchText & "%' "
        commandText &= " Order By CompanyName"
      Case 3
        commandText = "Select 'Opportunity' as Type, 'tLead' as Entity, l.LeadKey as EntityKey, l.Subject as LinkDescription, c.CompanyName" & _
        " from tLead l (nolock) " & _
        " inner join tLeadStatus ls (nolock) on l.LeadStatusKey = ls.LeadStatusKey" & _
        " left join tCompany c (nolock) on l.ContactCompanyKey = c.CompanyKey"
        commandText &= " Where ls.Active = 1 AND l.CompanyKey = " & companyKey
        commandText &= " AND (UPPER(Subject) like '%" & searchText & "%'"
        commandText &= "     OR UPPER(c.CompanyName) like '%" & searchText & "%')"
        If Not viewOtherOppRight Then commandText &= " AND AccountManagerKey = " & userKey
        ' Opportunities without a folder are always included; those in a folder are included only
        ' when that folder is among the client's keys.
        If oppFolderKeys.Length > 0 Then
          commandText &= " AND (l.CMFolderKey is null OR l.CMFolderKey in (" & oppFolderKeys & "))"
        Else
          commandText &= " AND l.CMFolderKey is null"
        End If
        commandText &= " Order By c.CompanyName, Subject"
    End Select


    l.RemoveParameters()
    addTable(l.ExecuteDataTable(CommandType.Text, commandText), "table")

    Return setResponse()

  End Function

End Class
End Namespace

' Loads one project's schedule data from database rows into TaskMgr objects held in mhTasks, keyed
' by task key, then links them and fills in supporting project and company settings. The order of
' calls matters: loadCompanyInfo reads company preferences and creates moDayMgr, which
' LoadProjectInfo then uses. LoadTasks fills mhTasks and computes assignment percent complete, and
' LoadChildren and LoadPredecessors then read mhTasks to attach child keys and predecessor links
' to each task. The remaining functions compare date strings, find the earliest or latest plan
' date across the loaded tasks, and turn numeric codes into display labels.
Imports System.Collections.Generic
Imports System.Net.Mail

Imports DDay.iCal
Imports DDay.iCal.Components
Imports Google.GData.Calendar
Imports Google.GData.Client
Imports Google.GData.Extensions

Imports System.Linq
Imports System.Threading
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Imports System.Threading.Tasks

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Imports WelneLio.Support.TaskMgr
Imports Google.Contacts

Namespace Support
    Partial Public Class ScheduleMgr

        Public mbDBInterfaceRequired As Boolean = True

        'Key properties
        Protected mhTasks As New Hashtable 'hashtable of TaskMgr
        Protected mlCurrentCompanyKey As Long = -1
        Protected alUpdatedCompanies As New ArrayList
        Protected mhUpdatedCompanies As New Hashtable
        ''' <summary>
        ''' Starts at 35 and is replaced by the company row's TimeZoneIndex in loadCompanyInfo; 35
        ''' is also the fallback used there when that column is null.
        ''' </summary>
        Private companyTimeZoneIndex As Long = 35

        'Properties that are overridden by project

        Protected miScheduleDirection As Integer = 1
        ''' <summary>
        ''' Has eight slots (0 to 7). LoadProjectInfo always sets slot 0 to True and fills slots 1
        ''' to 7 from the project's Sunday to Saturday columns before handing the array to moDayMgr.
        ''' </summary>
        Protected mabProjectWorkDay(7) As Boolean
        Protected msProjectNumber As String = ""

        Protected d As New DAL
        Protected u As New Utilities
        Protected f As New Functions
        ''' <summary>
        ''' Set by the constructor and passed on to the DayMgr created in loadCompanyInfo.
        ''' </summary>
        Protected msConn As String = ""

        Public ErrorString As String = ""
        Protected msInvalidPreds As String = ""
        Protected msPredPairs As String = ""
        Protected mhParentCheckedInCircDetection As New Hashtable
        Protected mhTaskProcessedInScheduling As New Hashtable

        Public poolCount As Long = 0

        'Supporting calls
        Protected Sub LoadTasks(Optional ByVal bScheduleOnly As Boolean = False)

            Dim drv As System.Data.DataRowView
            Dim t As TaskMgr

            ' Clearing first lets repeated calls rebuild the table from mdvTasks; Hashtable.Add
            ' throws on a duplicate key, so each TaskKey may appear only once in the view.
            mhTasks.Clear()

            For Each drv In mdvTasks

                t = New TaskMgr

                With t
                    .iTaskType = u.OverrideNull(drv("TaskType"), 0)
                    ' The same TaskKey column is kept twice: as sKey, which is the mhTasks key
                    ' used for parent, child and predecessor lookups, and as lTaskKey, which
                    ' LoadAssignmentPercComp joins into its SQL IN list.
                    .sKey = u.OverrideNull(drv("TaskKey"), "")
                    .lTaskKey = u.OverrideNull(drv("TaskKey"), 0)
                    ' Any row that has subtasks becomes a parent and is forced to type 1, which
                    ' UtilNamedType labels "Summary Task", whatever TaskType is stored.
                    If u.OverrideNull(drv("SubtaskCount"), 0) > 0 Then
                        .bParent = True
                        .iTaskType = 1
                    End If
                    ' sParentKey is assigned only for a positive SummaryTaskKey; otherwise it
                    ' keeps TaskMgr's own starting value, and LoadChildren matches parents against
                    ' this field.
                    If u.OverrideNull(drv("SummaryTaskKey"), 0) > 0 Then
                        .sParentKey = u.OverrideNull(drv("SummaryTaskKey"), "")
                    End If
                    .sTaskName = u.OverrideNull(drv("TaskName"))
                    .sTaskID = u.OverrideNull(drv("TaskID"))
                    .iTaskConstraint = u.OverrideNull(drv("TaskConstraint"), 0)
                    .iConstraintDayOfTheWeek = u.OverrideNull(drv("ConstraintDayOfTheWeek"), 0)
                    .lDuration = u.OverrideNull(drv("Duration"), 0)
                    ' Date fields are assigned only when the column holds a non-empty value, so a
                    ' task without that date keeps whatever value TaskMgr starts with.
                    If Len(u.OverrideNull(drv("ConstraintDate"), "")) > 0 Then .sConstraintDate = u.OverrideNull(drv("ConstraintDate"), Now.ToShortDateString)
                    If Len(u.OverrideNull(drv("ActStart"), "")) > 0 Then .sActStart = u.OverrideNull(drv("ActStart"), Now.ToShortDateString)
                    If Len(u.OverrideNull(drv("ActComplete"), "")) > 0 Then .sActComplete = u.OverrideNull(drv("ActComplete"), Now.ToShortDateString)
                    If Len(u.OverrideNull(drv("EventStart"), "")) > 0 Then .sEventStart = u.OverrideNull(drv("EventStart"), "")
                    If Len(u.OverrideNull(drv("EventEnd"), "")) > 0 Then .sEventEnd = u.OverrideNull(drv("EventEnd"), "")
                    .bWorkAnyDay = u.DBBool(u.OverrideNull(drv("WorkAnyDay"), 0))
                    .bExcludeFromStatus = u.DBBool(u.OverrideNull(drv("ExcludeFromStatus"), 0))
                    .iPercComp = u.OverrideNull(drv("PercComp"), 0)
                    .bPercCompSeparate = u.DBBool(u.OverrideNull(drv("PercCompSeparate"), 0))
                    .bMustFinishOnPredComplete = u.DBBool(u.OverrideNull(drv("MustFinishOnPredComplete"), 0))
                    .iScheduleTask = u.OverrideNull(drv("ScheduleTask"), 0)
                    .iMoneyTask = u.OverrideNull(drv("MoneyTask"), 0)
                    .iTrackBudget = u.OverrideNull(drv("TrackBudget"), 0)
                    .iProjectOrder = u.OverrideNull(drv("ProjectOrder"), 0)
                    .dDisplayOrder = u.OverrideNull(drv("DisplayOrder"), 0)
                    .iTaskLevel = u.OverrideNull(drv("TaskLevel"), 0)
                    'Important - need to preserve during moves this sequence
                    If Len(u.OverrideNull(drv("PlanStart"), "")) > 0 Then .sPlanStart = u.OverrideNull(drv("PlanStart"), Now.ToShortDateString)
                    If Len(u.OverrideNull(drv("PlanComplete"), "")) > 0 Then .sPlanComplete = u.OverrideNull(drv("PlanComplete"), Now.ToShortDateString)
                    'End important
                    If u.OverrideNull(drv("BudgetTaskKey"), 0) > 0 Then .sBudgetTaskKey = u.OverrideNull(drv("BudgetTaskKey"), "")
                    .bPredecessorsComplete = u.DBBool(u.OverrideNull(drv("PredecessorsComplete"), 0))
                    .recurringFreq = u.OverrideBlank(drv("RecurringFreq"), 0, "")
                    .recurringParentKey = u.OverrideBlank(drv("RecurringParentKey"), 0, "")

                End With

                ' With bScheduleOnly, only tasks whose iScheduleTask is 1 enter mhTasks. The
                ' others are dropped, so later child and predecessor lookups will not find them.
                If bScheduleOnly Then
                    If t.iScheduleTask = 1 Then mhTasks.Add(t.sKey, t)
                Else
                    mhTasks.Add(t.sKey, t)
                End If

            Next

            'Load the assignment % complete if the task is a phase summary task & using separate % complete option
            LoadAssignmentPercComp()

        End Sub

        ''' <summary>
        ''' Runs after mhTasks is full. It resets the assignment values on every task, collects the
        ''' parent tasks that keep a separate percent complete, and queries their assignments in
        ''' batches of 500 keys. Each result row is turned into an hours-weighted percent complete
        ''' on the matching task.
        ''' </summary>
        Protected Sub LoadAssignmentPercComp()
            'This method loads the assignment % complete for summary tasks using the separate percComp option
            Dim t As TaskMgr
            Dim item As DictionaryEntry
            Dim alSummaryTasks As New ArrayList

            'Load an ArrayList with all of the summary tasks that use separate % complete
            For Each item In mhTasks
                'Clear the flag for the next step
                t = CType(item.Value, TaskMgr)
                ' The reset covers every task, not only summary tasks, so a task that no longer
                ' qualifies or has no assignments ends up with the flag False and a value of 0.
                t.bHasAssignmentPercComp = False
                t.dAssignmentPercComp = 0
                If t.bParent And t.bPercCompSeparate Then
                    ' The numeric key is collected so that the IN list built below contains only
                    ' numbers.
                    alSummaryTasks.Add(t.lTaskKey)
                End If
            Next

            'Exit Sub if there are no summary tasks using separate % complete
            If alSummaryTasks.Count = 0 Then Exit Sub

            'Break the task list up into groups of 500 at a time to efficiently query the database for the assignment % complete values.
            'This query gets the data & returns the weighted average without formatting
            Dim startIndex As Integer = 0
            ' Example: 1203 summary tasks give batches of 500, 500 and 203, with startIndex moving
            ' 0, 500, 1000, 1203 before the loop ends.
            Dim toExtract As Integer
            Dim sUDTaskKeyList As String
            Dim sSQL As String
            Dim dtResults As DataTable
            Do While startIndex < alSummaryTasks.Count
                'Calculate the number to extract
                toExtract = Math.Min(500, alSummaryTasks.Count - startIndex)
                'Build the sUDTaskKeyList string for the sql statement
                sUDTaskKeyList = String.Join(",", alSummaryTasks.GetRange(startIndex, toExtract).ToArray())
                ' startIndex advances before the query runs, so the Continue Do taken when a batch
                ' returns nothing still moves on to the next batch.
                startIndex += toExtract
                'Build the SQL statement to get the weighted average % complete for this group of tasks
                sSQL = "SELECT tu.TaskKey"
                ' Hours that are null or below 1 count as 1. An assignment without hours therefore
                ' still carries weight instead of dropping out. Example: one assignment with 0
                ' hours at 50% and one with 3 hours at 100% give TotalHours 1+3=4 and
                ' TotalHoursComp 0.5+3=3.5, so the task gets 87.5.
                sSQL += ", SUM(CASE WHEN ISNULL(tu.Hours, 0) < 1 THEN 1 ELSE tu.Hours END) AS TotalHours"
                sSQL += ", SUM(CASE WHEN ISNULL(tu.Hours, 0) < 1 THEN 1 ELSE tu.Hours END * (ISNULL(tu.PercComp, 0) / 100.0)) AS TotalHoursComp"
                sSQL += " FROM tTaskUser tu (NOLOCK)"
                sSQL += " WHERE tu.TaskKey IN (" & sUDTaskKeyList & ")"
                ' Only assignments that carry a user key or a service key are counted.
                sSQL += " AND (ISNULL(tu.UserKey, 0) > 0 OR ISNULL(tu.ServiceKey, 0) > 0)"
                sSQL += " GROUP BY tu.TaskKey"

                'Execute the sql query
                d.RemoveParameters()
                dtResults = d.ExecuteDataTable(CommandType.Text, sSQL)
                ' Tasks in a batch that returns nothing keep the False/0 values set by the first
                ' loop.
                If dtResults Is Nothing Then Continue Do
                'Iterate throug the results and update the task % complete
                For Each row As DataRow In dtResults.Rows
                    Dim taskKey As String
                    taskKey = u.OverrideNull(row("TaskKey"), "")
                    ' Rows whose key is not in mhTasks are ignored.
                    If Not mhTasks.Contains(taskKey) Then Continue For

                    Dim totalHours As Double = u.OverrideNull(row("TotalHours"), 0)
                    Dim totalHoursComp As Double = u.OverrideNull(row("TotalHoursComp"), 0)

                    Dim percComp As Double = u.SafeDiv(totalHoursComp, totalHours, 0) * 100

                    ' Clamping keeps the stored value between 0 and 100 even when assignment
                    ' PercComp values fall outside that range.
                    If percComp < 0 Then percComp = 0
                    If percComp > 100 Then percComp = 100

                    t = CType(mhTasks(taskKey), TaskMgr)
                    t.bHasAssignmentPercComp = True
                    t.dAssignmentPercComp = percComp
                Next
            Loop
        End Sub

        ''' <summary>
        ''' Rebuilds each parent's alChildren from the sParentKey of the other tasks, using a nested
        ''' scan of mhTasks, so it must run after LoadTasks. Only tasks flagged bParent collect
        ''' children. A task whose parent key names a task that is missing or not flagged stays
        ''' unattached.
        ''' </summary>
        Protected Sub LoadChildren()

            If mhTasks.Count = 0 Then Exit Sub

            Dim t As TaskMgr
            Dim item As DictionaryEntry

            'Clear out all existing children first
            For Each item In mhTasks
                t = CType(item.Value, TaskMgr)
                ' Clearing first keeps a second call from adding each child twice.
                t.alChildren.Clear()
            Next

            For Each item In mhTasks

                t = CType(item.Value, TaskMgr)

                If t.bParent Then

                    Dim t2 As TaskMgr
                    Dim item2 As DictionaryEntry

                    Dim sKey As String = t.sKey

                    For Each item2 In mhTasks
                        t2 = CType(item2.Value, TaskMgr)
                        ' Children are added in Hashtable enumeration order, which has no relation
                        ' to display or project order.
                        If t2.sParentKey = sKey Then t.alChildren.Add(t2.sKey)
                    Next

                End If

            Next

        End Sub

        ''' <summary>
        ''' Each row of mdvPreds can add two entries. The first has a fourth argument of True; it is
        ''' added when the predecessor is a valid scheduling task or the row is cross-project, and
        ''' cross-project rows also pass PredecessorPercComp. The second has a fourth argument of
        ''' False and depends on direction. In the forward direction it is added to the successor
        ''' and points at the predecessor. In the other direction the link is reversed: the
        ''' predecessor task receives the successor's key.
        ''' </summary>
        Protected Sub LoadPredecessors(ByVal iScheduleDirection As Integer)
            If mhTasks.Count = 0 Then Exit Sub

            Dim t As TaskMgr
            Dim drv As DataRowView
            Dim sTaskKey As String
            Dim sPredTaskKey As String

            For Each drv In mdvPreds
                sTaskKey = u.OverrideNull(drv("TaskKey"), "")
                sPredTaskKey = u.OverrideNull(drv("PredecessorKey"), "")
                ' The Hashtable indexer returns Nothing for a missing key, so rows for tasks not
                ' loaded, for example those filtered out by bScheduleOnly, are skipped.
                t = CType(mhTasks(sTaskKey), TaskMgr)
                If t IsNot Nothing Then
                    If SchedulingIsValidTask(sPredTaskKey) Or u.OverrideNull(drv("CrossProject"), 0) = 1 Then
                        t.AddPredecessor(sPredTaskKey, u.OverrideNull(drv("Lag"), 0), u.OverrideNull(drv("InWeeks"), 0), True, IIf(drv("CrossProject") = 1, u.OverrideNull(drv("PredecessorPercComp"), -1), -1))
                    End If
                    If iScheduleDirection = kFROM_PROJECT_START Then
                        If SchedulingIsValidTask(sPredTaskKey) Then
                            t.AddPredecessor(sPredTaskKey, u.OverrideNull(drv("Lag"), 0), u.OverrideNull(drv("InWeeks"), 0), False, -1)
                        End If
                    Else
                        ' t now refers to the predecessor task, and nothing is added when that
                        ' task is not in mhTasks.
                        t = CType(mhTasks(sPredTaskKey), TaskMgr)
                        If t IsNot Nothing Then
                            t.AddPredecessor(sTaskKey, u.OverrideNull(drv("Lag"), 0), u.OverrideNull(drv("InWeeks"), 0), False, -1)
                        End If
                    End If

                End If
            Next

            ' Cross-project rows add the predecessor's plan start, plan complete and duration to
            ' the successor, then write a log row tied to scheduleProcessKey. A failed log write
            ' is swallowed so that loading carries on.
            For Each drv In mdvCrossProjectPreds
                sTaskKey = u.OverrideNull(drv("TaskKey"), "")
                sPredTaskKey = u.OverrideNull(drv("PredecessorKey"), "")
                t = CType(mhTasks(sTaskKey), TaskMgr)
                If t IsNot Nothing Then
                    t.addCrossProjectPredecessor(sPredTaskKey, u.OverrideNull(drv("Lag"), 0), drv("PredPlanStart"), drv("PredPlanComplete"), u.OverrideNull(drv("PredPlanDuration"), 0))

                    Try
                        d.RemoveParameters()
                        d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
                        d.AddParameter("@TaskKey", sTaskKey)
                        d.AddParameter("@PredTaskKey", sPredTaskKey)
                        d.AddParameter("@PredTaskPlanComplete", drv("PredPlanComplete"))
                        d.ExecNonQuery("sptScheduleProcessCrossProjectPredLogInsert")
                    Catch ex As Exception
                        'pass silently
                    End Try
                End If
            Next

        End Sub

        ''' <summary>
        ''' Each query runs in its own Try, so a failure is logged and the next step still runs.
        ''' When no preference row comes back, the method returns before moDayMgr is created at the
        ''' end, and LoadProjectInfo relies on that object.
        ''' </summary>
        Public Sub loadCompanyInfo(companyKey As Long)
            mlCompanyKey = companyKey

            Try
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                Dim drow As DataRow = d.ExecuteDataRow("sptCompanyGet")
                If drow IsNot Nothing Then
                    companyTimeZoneIndex = u.OverrideNull(drow("TimeZoneIndex"), 35)
                End If
            Catch ex As Exception
                LogMessage("7: " + ex.Message, True)
            End Try

            Try
                d.RemoveParameters()
                d.AddParameter("@CompanyKey", mlCompanyKey)
                Dim drow As DataRow = d.ExecuteDataRow("sptPreferenceGet")
                If drow Is Nothing Then Exit Sub

                ' Null preferences default to True for auto-scheduling and for actual dates
                ' updating the plan, and to False for task end dates. These company values are the
                ' last fallback in LoadProjectInfo.
                companyAutoScheduleProjects = u.DBBool(u.OverrideNull(drow("AutoScheduleProjects"), 1))
                companyActualDateUpdatesPlan = u.DBBool(u.OverrideNull(drow("ActualDateUpdatesPlan"), 1))
                companyAutoScheduleTaskEndDate = u.DBBool(u.OverrideNull(drow("AutoScheduleTaskEndDate"), 0))

                ' Each customization flag is set by a substring search. The first search is
                ' case-sensitive. The others lowercase the text and look for lowercase names, so
                ' any casing matches.
                Dim customizations As String = u.OverrideBlank(drow("Customizations"))

                bribeliaSummaryActualDatesCustomization = customizations.IndexOf("bribeliaSummaryActualDates") >= 0
                galbetroPercCompCustomization = customizations.ToLower().IndexOf("galbetrosave") >= 0
                fusionPastBucket = customizations.ToLower().IndexOf("fusionpastbucket") >= 0
                logActualDateUpdate = customizations.ToLower().IndexOf("logactualdateupdate") >= 0

            Catch ex As Exception
                LogMessage("8: " + ex.Message, True)
            End Try

            ' Built from the connection string, settings and time zone table; LoadProjectInfo
            ' calls it to load idle days and work days.
            moDayMgr = New DayMgr(msConn, TMSettings, tzs)
        End Sub

        ''' <summary>
        ''' Returns False when the project query throws or returns no row, before any member field
        ''' is changed. Each of the three flags is resolved in order: the project column, then the
        ''' company column in the same row, then the company value loaded by loadCompanyInfo.
        ''' </summary>
        Protected Function LoadProjectInfo(ByVal lProjectKey As Long) As Boolean

            Dim row As DataRow
            Dim lOfficeKey As Long
            Try
                d.RemoveParameters()
                d.AddParameter("@ProjectKey", lProjectKey)
                row = d.ExecuteDataRow("sptProjectGet")
                If row Is Nothing Then Return False
            Catch ex As Exception
                LogMessage("9: " + ex.Message, True)
                Return False
            End Try

            msProjectStartDate = u.OverrideNull(row("StartDate"), "")
            msProjectCompleteDate = u.OverrideNull(row("CompleteDate"), "")
            ' A null direction becomes 1, which UtilNamedDirection labels "From Project Start".
            miScheduleDirection = u.OverrideNull(row("ScheduleDirection"), 1)
            msProjectNumber = u.OverrideNull(row("ProjectNumber"))

            lOfficeKey = u.OverrideNull(row("OfficeKey"), 0)

            'Loads the autoscheduled projects flag. Project level overrides the company level
            If Not IsDBNull(row("AutoScheduleProjects")) Then
                mbAutoScheduleProjects = u.DBBool(row("AutoScheduleProjects"))    'First check the override at the project level
            Else
                If Not IsDBNull(row("CompanyAutoScheduleProjects")) Then
                    mbAutoScheduleProjects = u.DBBool(row("CompanyAutoScheduleProjects"))  'if project level is null, check the company level
                Else
                    mbAutoScheduleProjects = companyAutoScheduleProjects    'Other wise resort to the member level
                End If
            End If

            'Loads the ActualDateUpdatesPlan flag. Project level overrides the company level
            If Not IsDBNull(row("ActualDateUpdatesPlan")) Then
                mbActualDateUpdatesPlan = u.DBBool(row("ActualDateUpdatesPlan"))
            Else
                If Not IsDBNull(row("CompanyActualDateUpdatesPlan")) Then
                    mbActualDateUpdatesPlan = u.DBBool(row("CompanyActualDateUpdatesPlan"))
                Else
                    mbActualDateUpdatesPlan = companyActualDateUpdatesPlan
                End If
            End If


            'Loads the AutoScheduleTaskEndDate flag. Project level overrides the company level
            If Not IsDBNull(row("AutoScheduleTaskEndDate")) Then    'First check the override at the project level
                mbAutoScheduleTaskEndDate = u.DBBool(row("AutoScheduleTaskEndDate"))
            Else
                If Not IsDBNull(row("CompanyAutoScheduleTaskEndDate")) Then
                    mbAutoScheduleTaskEndDate = u.DBBool(row("CompanyAutoScheduleTaskEndDate"))  'if project level is null, check the company level
                Else
                    mbAutoScheduleTaskEndDate = companyAutoScheduleTaskEndDate    'Other wise resort to the member level
                End If
            End If

            ' The anchor date for the chosen direction falls back to today when it is empty, so
            ' scheduling always has a start date (forward) or an end date (backward).
            If miScheduleDirection = kFROM_PROJECT_START And Len(msProjectStartDate) = 0 Then msProjectStartDate = Now.ToShortDateString
            If miScheduleDirection = kFROM_PROJECT_END And Len(msProjectCompleteDate) = 0 Then msProjectCompleteDate = Now.ToShortDateString

            mlProjectKey = lProjectKey

            mabProjectWorkDay(0) = True
            mabProjectWorkDay(1) = u.DBBool(row("WorkSun"))
            mabProjectWorkDay(2) = u.DBBool(row("WorkMon"))
            mabProjectWorkDay(3) = u.DBBool(row("WorkTue"))
            mabProjectWorkDay(4) = u.DBBool(row("WorkWed"))
            mabProjectWorkDay(5) = u.DBBool(row("WorkThur"))
            mabProjectWorkDay(6) = u.DBBool(row("WorkFri"))
            mabProjectWorkDay(7) = u.DBBool(row("WorkSat"))
            'Important - the following clause ensures all days per week are assigned so timeline does not stop
            If u.OverrideNull(row("WorkSun"), 0) + u.OverrideNull(row("WorkMon"), 0) + u.OverrideNull(row("WorkTue"), 0) + u.OverrideNull(row("WorkWed"), 0) + u.OverrideNull(row("WorkThur"), 0) + u.OverrideNull(row("WorkFri"), 0) + u.OverrideNull(row("WorkSat"), 0) = 0 Then
                mabProjectWorkDay(2) = True
                mabProjectWorkDay(3) = True
                mabProjectWorkDay(4) = True
                mabProjectWorkDay(5) = True
                mabProjectWorkDay(6) = True
            End If
            ' Idle days for the company and office are loaded before the project's work-day
            ' pattern is handed over.
            moDayMgr.LoadIdleDays(mlCompanyKey, True, lOfficeKey)
            moDayMgr.LoadProjectWorkDays(mabProjectWorkDay)

            Return True

        End Function

        ''' <summary>
        ''' Returns the earlier of two date strings, or sDate1 when they are equal. Any value CDate
        ''' cannot parse, such as a blank or " ", makes it return "" instead of throwing.
        ''' </summary>
        Protected Function UtilDateMin(ByVal sDate1 As String, ByVal sDate2 As String) As String
            'Important - need to account for " " dates sent from each object - logic is reverse due to testing for which is older
            'End important
            Try
                If CDate(sDate1) > CDate(sDate2) Then
                    Return sDate2
                Else
                    Return sDate1
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the later of two date strings, or sDate2 when they are equal. Any value CDate
        ''' cannot parse gives "".
        ''' </summary>
        Protected Function UtilDateMax(ByVal sDate1 As String, ByVal sDate2 As String) As String
            'Important - need to account for " " dates sent from each object - logic is reverse due to testing for which is older
            'End important
            Try
                If CDate(sDate1) > CDate(sDate2) Then
                    Return sDate1
                Else
                    Return sDate2
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Scans every task except those with constraint 7, which UtilNamedConstraint labels
        ''' "Duration Of Project". It returns the latest plan complete when findMax is set,
        ''' otherwise the earliest plan start. The local d hides the class field of the same name
        ''' inside this function.
        ''' </summary>
        Protected Function UtilCalcMinMaxProjectDate(Optional ByVal findMax As Boolean = True) As Date
            Dim t As TaskMgr
            Dim item As DictionaryEntry
            Dim d As Date
            Dim bIsFirstTask As Boolean = True

            ' The seed lies far outside any expected plan date, so the first counted task always
            ' replaces it.
            If findMax Then d = "1901-01-01" Else d = "2079-01-01"

            For Each item In mhTasks
                t = CType(item.Value, TaskMgr)
                If t.iTaskConstraint <> 7 Then
                    ' Only records whether at least one task was counted; it does not affect the
                    ' comparison.
                    If bIsFirstTask Then bIsFirstTask = False
                    If findMax Then
                        If CDate(t.sPlanComplete) > d Then d = CDate(t.sPlanComplete)
                    Else
                        If CDate(t.sPlanStart) < d Then d = CDate(t.sPlanStart)
                    End If
                End If
            Next

            ' When no task qualifies, the result comes from the project's own complete and start
            ' dates held in msProjectCompleteDate and msProjectStartDate.
            If bIsFirstTask Then
                If findMax Then
                    d = CDate(u.OverrideBlank(msProjectCompleteDate, msProjectStartDate))
                Else
                    d = CDate(u.OverrideBlank(msProjectStartDate, msProjectCompleteDate))
                End If
            End If

            Return d

        End Function

        Protected Function UtilNamedConstraint(ByVal iTaskConstraint As Integer) As String
            Select Case iTaskConstraint
                Case 0
                    ' Code 0 has no fixed name: its label follows the project's schedule
                    ' direction.
                    If miScheduleDirection = kFROM_PROJECT_START Then Return "As Soon As Possible" Else Return "As Late As Possible"
                Case 1
                    Return "Must Start On"
                Case 2
                    Return "Must Finish On"
                Case 3
                    Return "Finish No Earlier Than"
                Case 4
                    Return "Finish No Later Than"
                Case 5
                    Return "Start No Earlier Than"
                Case 6
                    Return "Start No Later Than"
                Case 7
                    Return "Duration Of Project"

                Case Else
                    Return "N/A"
            End Select
        End Function

        Protected Function UtilNamedDirection(ByVal iScheduleDirection As String)
            ' The value arrives as a string and is converted with CDbl, so "1" and "1.0" both give
            ' "From Project Start". Any other number gives "From Project Complete", and a
            ' non-numeric string makes CDbl throw.
            If CDbl(iScheduleDirection) = 1 Then Return "From Project Start" Else Return "From Project Complete"
        End Function

        Protected Function UtilNamedStatus(ByVal iTaskStatus As Integer) As String
            Select Case iTaskStatus
                Case 1
                    Return "Green"
                Case 2
                    Return "Yellow"
                Case 3
                    Return "Red"
                Case Else
                    Return "N/A"
            End Select
        End Function

        ''' <summary>
        ''' Only codes 1 and 2 have names. LoadTasks forces every parent task to 1.
        ''' </summary>
        Protected Function UtilNamedType(iTaskType As Integer) As String
            Select Case iTaskType
                Case 1
                    Return "Summary Task"
                Case 2
                    Return "Tracking Task"
            End Select

            Return "N/A"
        End Function

        ''' <summary>
        ''' Stores the connection string and the settings and time zone objects that loadCompanyInfo
        ''' later passes to DayMgr. moDayMgr is not created here, so loadCompanyInfo must run before
        ''' LoadProjectInfo.
        ''' </summary>
        Public Sub New(sConn As String, TMSettings As Config, tzs As Hashtable)
            msConn = sConn
            d = New DAL(sConn)
            d.AutoCloseConnection = True
            Me.TMSettings = TMSettings
            Me.tzs = tzs
        End Sub
    End Class

End Namespace

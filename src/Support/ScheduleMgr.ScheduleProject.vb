Imports WelneLio.Support
Imports com.TheSilentGroup.Fluorine
Imports System.Collections.Generic



Namespace Support

    Partial Public Class ScheduleMgr

#Region "Private Definitions"

#End Region

        ''' <summary>
        ''' Runs one scheduling pass for a project. It returns True on success and also when the
        ''' project has no tasks. It returns False on a timeout, a reported circular relationship or
        ''' an unexpected exception. The order is: log the start, load the project and tasks,
        ''' refresh percent complete, date unconstrained tasks and then constrained ones, fill
        ''' predecessor and event dates, hand the results to the update methods, queue cross-project
        ''' successors, then log the end and notify.
        ''' </summary>
        Public Function ScheduleProject(ByVal lProjectKey As Long, Optional ByVal timeoutMinutes As Integer = 0, Optional ByVal nightlySchedule As Boolean = False) As Boolean
            Dim lIdx As Long
            Dim oTask As TaskMgr
            Dim sKey As String
            Dim tPlanStart As Date
            Dim alScheduled As ArrayList
            Dim lScheduledIdx As Long


            Try

                ' The default timeoutMinutes of 0 skips setTimeout entirely.
                If timeoutMinutes > 0 Then setTimeout(timeoutMinutes)

                ' A failure to start the process log is swallowed so scheduling still goes ahead.
                ' If the call throws before the assignment, scheduleProcessKey keeps its previous
                ' value, and the later error and end log calls use that value.
                Try
                    d.RemoveParameters()
                    d.AddParameter("@ProjectKey", lProjectKey)
                    d.AddParameter("@NightlySchedule", u.DBBoolValue(nightlySchedule))
                    d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, ParameterDirection.Output)
                    d.ExecNonQuery("sptScheduleProcessLogStart")
                    scheduleProcessKey = u.cGUID(u.OverrideBlank(d.GetParameterValue("@ScheduleProcessKey")))
                Catch ex As Exception

                End Try

                ' tPlanStart is taken in UTC and only feeds the timestamp of the log line below.
                tPlanStart = Now.ToUniversalTime

                LogMessage(FormatDateTime(tPlanStart, DateFormat.ShortDate) & " " & FormatDateTime(tPlanStart, DateFormat.LongTime) & ". Scheduling ProjectKey: " & lProjectKey & ". CompanyKey: " & Me.mlCompanyKey, False)

                LoadProjectInfo(lProjectKey)

                LoadTasksComplete(lProjectKey, miScheduleDirection)		'sort order wouldn't mean anything to us

                ' An empty task table is written to the process log as an error but still returns
                ' True. The end log and the notification are skipped on this path.
                If mhTasks.Count = 0 Then
                    d.RemoveParameters()
                    d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
                    d.AddParameter("@ErrorText", "Task Count is 0")
                    d.AddParameter("@CircTaskKey", 0)
                    d.ExecNonQuery("sptScheduleProcessLogUpdateError")
                    Return True
                End If

                Dim tEnum As IDictionaryEnumerator = mhTasks.GetEnumerator
                While tEnum.MoveNext
                    oTask = tEnum.Value
                    ' Only tasks with iScheduleTask 1, bPercCompSeparate set and iTaskType 2 are
                    ' refreshed from sptTaskUserRollupPercCompOnly, before any dates are computed.
                    ' A null PercComp becomes 0, and null actual dates leave the task's current
                    ' strings untouched.
                    If oTask.iScheduleTask = 1 And oTask.bPercCompSeparate And oTask.iTaskType = 2 Then
                        Try
                            d.RemoveParameters()
                            d.AddParameter("@TaskKey", oTask.lTaskKey)
                            Dim dr As DataRow = d.ExecuteDataRow("sptTaskUserRollupPercCompOnly")
                            If Not dr Is Nothing Then
                                oTask.iPercComp = u.OverrideNull(dr("PercComp"), 0)
                                If Not IsDBNull(dr("ActStart")) Then oTask.sActStart = CStr(dr("ActStart"))
                                If Not IsDBNull(dr("ActComplete")) Then oTask.sActComplete = CStr(dr("ActComplete"))
                            End If

                        Catch ex As Exception
                            ' A failing refresh for one task is logged with prefix 4, and the loop
                            ' goes on to the next task.
                            LogMessage("4: " & ex.Message, True)
                        End Try
                    End If
                End While


                'push predecessor tasks down to the last relevant activity
                SchedulingPushPredecessorsDown(False)


                ' SchedulingSetTaskDates reports circular relationships only by setting
                ' ErrorString and CircTaskKey, so ErrorString is cleared first. It is tested at
                ' the top of each iteration, so an error raised while dating one task stops the
                ' pass before the next task.
                ErrorString = ""
                Dim alTasksNeedConstraintsScheduled As ArrayList = New ArrayList
                tEnum = mhTasks.GetEnumerator
                While tEnum.MoveNext
                    ' A timeout returns False at once without writing an error to the process log.
                    If isBeyondTimeout() Then
                        Return False
                    End If
                    If Len(ErrorString) > 0 Then
                        LogMessage("Error during scheduling project: " & lProjectKey & ". " & ErrorString, False)

                        d.RemoveParameters()
                        d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
                        d.AddParameter("@ErrorText", ErrorString)
                        d.AddParameter("@CircTaskKey", CircTaskKey)
                        d.ExecNonQuery("sptScheduleProcessLogUpdateError")

                        ' add to log
                        Try
                            ' Only a positive CircTaskKey is looked up, using its string form as
                            ' the mhTasks key. A failed lookup or event write is ignored so the
                            ' False return still happens.
                            If Me.CircTaskKey > 0 Then
                                Dim circTask As TaskMgr = mhTasks(Me.CircTaskKey.ToString())
                                If circTask IsNot Nothing Then
                                    Dim oFunctions As Functions = New Functions(d)
                                    oFunctions.LogEvent(0, mlCompanyKey, "Project", lProjectKey, "Circular Predecessor", lProjectKey, "Circular Predecessor Task: " & circTask.sTaskID & "-" & circTask.sTaskName, msProjectNumber, "")
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                        ' CircTaskKey is reset so a later pass on this instance does not report a
                        ' stale circular task.
                        Me.CircTaskKey = 0
                        Return False
                    End If
                    oTask = tEnum.Value
                    ' mhTaskProcessedInScheduling is the visited set that SchedulingSetTaskDates
                    ' uses to detect cycles. It is cleared once per root task, so only tasks
                    ' entered during this root's recursion count as revisits.
                    Me.mhTaskProcessedInScheduling.Clear()  'reset the hash table for the next task...otherwise tasks in the later portions of schedule will have carryover from the 
                    'task in the previous table.

                    If oTask.iTaskConstraint <> kDEFAULTCONSTRAINT Then
                        ' Tasks whose iTaskConstraint differs from kDEFAULTCONSTRAINT are deferred
                        ' and dated after the unconstrained pass. Tasks already marked bScheduled
                        ' return immediately when the deferred tasks recurse into them.
                        alTasksNeedConstraintsScheduled.Add(oTask)
                    Else
                        SchedulingSetTaskDates(oTask)
                    End If

                End While

                'tasks with constraints are scheduled after all the other tasks
                If alTasksNeedConstraintsScheduled.Count > 0 Then
                    Dim j As Long
                    For j = 0 To alTasksNeedConstraintsScheduled.Count - 1
                        ' Each deferred task gets a fresh visited set, as in the main loop. No
                        ' timeout or error test runs between these tasks, so their errors are
                        ' caught only by the check after the loop.
                        Me.mhTaskProcessedInScheduling.Clear()
                        SchedulingSetTaskDates(alTasksNeedConstraintsScheduled(j))
                    Next j
                End If

                ' This check catches an error from the last task of the main loop or from any
                ' constrained task. The in-loop check only runs before the next iteration.
                If Len(ErrorString) > 0 Then
                    LogMessage("Error during scheduling project: " & lProjectKey & ". " & ErrorString, False)
                    d.RemoveParameters()
                    d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
                    d.AddParameter("@ErrorText", ErrorString)
                    d.AddParameter("@CircTaskKey", CircTaskKey)
                    d.ExecNonQuery("sptScheduleProcessLogUpdateError")
                    Me.CircTaskKey = 0
                    Return False
                End If

                UISetBudgetTaskKeys()

                'set all the BLANK task dates for predecessor tasks to the planCompleted date of their successor
                SchedulingSetPredecessorsComplete()
                ' These timeout checks can return False after dates have been computed but before
                ' SchedulingUpdateTasks is reached.
                If isBeyondTimeout() Then
                    Return False
                End If
                SchedulingSetEventDates()
                If isBeyondTimeout() Then
                    Return False
                End If

                ' Tasks are passed on before the project. Both calls run only when no error or
                ' timeout has ended the pass.
                SchedulingUpdateTasks(lProjectKey)
                SchedulingUpdateProject(lProjectKey)

                ' A cross-project cycle is only logged. The pass still logs its end, sends the
                ' notification and returns True.
                If addCrossProjectSuccessors(lProjectKey, lProjectKey) = False Then
                    'circular relationship detected
                    LogMessage("End processing " & lProjectKey & " due to circular cross project relationship", False)
                End If

                ' The end log and the notification share one Try, so a failing end log also skips
                ' the notification. Neither failure changes the True result.
                Try
                    d.RemoveParameters()
                    d.AddParameter("@ScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
                    d.ExecNonQuery("sptScheduleProcessLogEnd")
                    scheduleUpdatedRTN(lProjectKey)
                Catch ex As Exception

                End Try

                Return True

            Catch ex As Exception
                ' Any unexpected exception is logged with its stack trace and becomes False. The
                ' process log row is not marked with an error on this path.
                LogMessage(ex.Message & " " & ex.StackTrace, False)
                Return False
            End Try
        End Function

        Private Sub scheduleUpdatedRTN(projectKey As Long)
            ' Builds an ASObject payload holding the project key. It passes the payload, the event
            ' name projects.scheduleUpdated, the site address, the site ID and the company key to
            ' u.realTimeNotification.
            Dim data As ASObject = New ASObject
            data("projectKey") = projectKey
            u.realTimeNotification(Me.TMSettings.WebPublicSiteAddress, Me.TMSettings.SiteID, Me.mlCompanyKey, "projects.scheduleUpdated", data, 0)
        End Sub

        ''' <summary>
        ''' Walks successor projects depth first and returns False as soon as a chain leads back to
        ''' originalProjectKey. Example: project 10 lists successor 11, and 11 lists successor 10.
        ''' The call for 11 finds 10 equal to the original, returns False, and that False passes up
        ''' through the call for 10. Each level sends its project and scheduleProcessKey to
        ''' sptCrossProjectPredsQueueAddSuccessors before reading the rows.
        ''' </summary>
        Private Function addCrossProjectSuccessors(originalProjectKey As Long, currentProjectKey As Long) As Boolean
            d.RemoveParameters()
            d.AddParameter("@ProjectKey", currentProjectKey)
            d.AddParameter("@AddedByScheduleProcessKey", SqlDbType.UniqueIdentifier, scheduleProcessKey)
            Dim ar As Array = d.ExecuteArrayList("sptCrossProjectPredsQueueAddSuccessors").ToArray()
            For Each h As ASObject In ar
                'this is a flat arraylist of project keys with a subobject of project successor key and project pred task key (same value)
                Dim successorProjectKey As Long = u.OverrideBlank(h("ProjectKey"), 0, "")

                If successorProjectKey = originalProjectKey Then
                    LogMessage("Circular relationship with project: " & currentProjectKey & " and " & successorProjectKey, False)
                    Return False
                Else
                    Dim b As Boolean = addCrossProjectSuccessors(originalProjectKey, successorProjectKey)
                    If b = False Then
                        Return False
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Recalculates bucket rows for every task-user assignment on ScheduleTask = 1 tasks of
        ''' mlProjectKey, so that field must already identify the project. Nothing is thrown. A
        ''' failing assignment is logged and skipped, and any other failure ends the method with a
        ''' single log line.
        ''' </summary>
        Public Sub RescheduleBuckets()
            Try
                Dim d2 As New DAL(msConn)
                Dim systemUserKey As Long = 0
                Try
                    ' The acting user is the lowest UserKey among the company's active
                    ' administrators. If the query fails or finds no one, systemUserKey stays 0
                    ' and is still passed to TaskUserHour.
                    Dim dr As DataRow = d2.ExecuteDataRow(CommandType.Text, "SELECT MIN(UserKey) AS UserKey FROM tUser (nolock) WHERE CompanyKey=" & mlCompanyKey & " AND Active = 1 AND Administrator = 1")
                    If Not dr Is Nothing Then
                        systemUserKey = u.OverrideNull(dr("UserKey"), 0)
                    End If
                Catch ex As Exception
                    LogMessage("5: " & ex.Message, True)
                End Try

                ' TimeZoneIndex falls back to 35 when sptCompanyGet fails, returns no row or
                ' returns a null value.
                Dim timeZoneIndex As Long = 35
                Try
                    d.RemoveParameters()
                    d.AddParameter("@CompanyKey", Me.mlCompanyKey)
                    Dim dr As DataRow = d.ExecuteDataRow("sptCompanyGet")
                    If Not dr Is Nothing Then
                        timeZoneIndex = u.OverrideNull(dr("TimeZoneIndex"), 35)
                    End If
                Catch ex As Exception
                    LogMessage("6: " & ex.Message, True)
                End Try
                ' localToday is today in the company time zone. Passing through ToShortDateString
                ' drops the time part before the implicit conversion back to Date.
                Dim localToday As Date = u.ToLocalTime(Now.ToUniversalTime, timeZoneIndex, tzs, -1, #1/1/1900#).ToShortDateString

                Dim tuh As TaskUserHour = Nothing
                ' One TaskUserHour instance serves every assignment. Its connection string, and
                ' the one given to loadForAssignment, both append Max Pool Size=1000.
                tuh = New TaskUserHour("TaskManager-ScheduleMgr", mlCompanyKey, systemUserKey, tzs, msConn & ";Max Pool Size=1000;", Me.TMSettings)

                d.RemoveParameters()
                'Get the taskUsers of the project...do not dig down through all child tasks.

                Dim dt As DataTable = d2.ExecuteDataTable(CommandType.Text,
                                                          "SELECT tu.*, t.PlanStart, t.PlanComplete, t.PlanDuration, ISNULL(t.WorkAnyDay, 0) AS WorkAnyDay, p.ProjectKey, p.WorkSun, p.WorkMon, p.WorkTue, p.WorkWed, p.WorkThur, p.WorkFri, p.OfficeKey" & _
                                                          " FROM tTaskUser tu (NOLOCK) INNER JOIN tTask t (NOLOCK) ON tu.TaskKey = t.TaskKey INNER JOIN tProject p (NOLOCK) ON t.ProjectKey = p.ProjectKey" & _
                                                          " WHERE t.ScheduleTask = 1 AND t.ProjectKey = " & mlProjectKey)
                If dt.Rows.Count > 0 Then
                    Dim ar As Array
                    ar = u.getArrayFromDataTable(dt)
                    ' Each row is first loaded through TaskUserHour.loadForAssignment. Its bucket
                    ' row is then recalculated over the task's PlanStart to PlanComplete span,
                    ' using PlanDuration.
                    For Each assignment As Object In ar
                        Try
                            TaskUserHour.loadForAssignment(assignment, True, True, msConn & ";Max Pool Size=1000;", Date.MinValue, Nothing, Nothing, localToday)
                            tuh.recalcBucketRow(assignment, CDate(assignment("PlanStart")), CDate(assignment("PlanComplete")), u.OverrideBlank(assignment("PlanDuration"), 0, ""), False)
                        Catch ex As Exception
                            LogMessage("Error recalculating bucket row. TaskUserKey: " & u.OverrideBlank(assignment("TaskUserKey"), 0, "").ToString & ". Error: " & ex.Message & vbCrLf & "Call Stack: " & ex.StackTrace, False)
                        End Try
                    Next
                End If
            Catch ex As Exception
                LogMessage("Error in RescheduleBuckets. ProjectKey=" & mlProjectKey & ". " & ex.Message & " " & ex.StackTrace, False)
            End Try


        End Sub

        ''' <summary>
        ''' Searches predecessors depth first from sTaskKey. It returns True when sFindKey is
        ''' reached, when a task lists itself as a predecessor, or when sFindKey equals sTaskKey at
        ''' a task that has predecessors. Example: A has predecessor B and B has predecessor C;
        ''' searching for C from A checks B, recurses into B and matches C. An unknown key, an empty
        ''' list or an exhausted loop gives False.
        ''' </summary>
        Protected Function SchedulingFindTaskInPredecessors(ByVal sFindKey As String, _
                ByVal sTaskKey As String) As Boolean
            Dim oTask As TaskMgr
            Dim i As Long
            Dim sKey As String

            oTask = mhTasks(sTaskKey)
            If oTask Is Nothing Then
                Return False
            Else
                If oTask.alPreds.Count = 0 Then
                    Return False
                Else
                    For i = 0 To oTask.alPreds.Count - 1
                        sKey = oTask.alPreds(i).sPredKey
                        If StrComp(sKey, sFindKey) = 0 Or StrComp(sKey, sTaskKey) = 0 Or StrComp(sFindKey, sTaskKey) = 0 Then
                            Return True
                        End If
                        If SchedulingFindTaskInPredecessors(sFindKey, sKey) Then
                            Return True
                        End If
                    Next i
                End If
            End If
        End Function

        ''' <summary>
        ''' Runs the same depth-first search over alChildren and returns True only if sFindKey
        ''' appears somewhere below sTaskKey. The starting task itself never matches, and finishing
        ''' the loop returns the default False.
        ''' </summary>
        Protected Function SchedulingFindTaskInChildren(ByVal sFindKey As String, _
                ByVal sTaskKey As String) As Boolean
            Dim oTask As TaskMgr
            Dim i As Long
            Dim sKey As String

            oTask = mhTasks(sTaskKey)
            If oTask Is Nothing Then
                Return False
            Else
                If oTask.alChildren.Count = 0 Then
                    Return False
                Else
                    For i = 0 To oTask.alChildren.Count - 1
                        sKey = oTask.alChildren(i)
                        If StrComp(sKey, sFindKey) = 0 Then
                            Return True
                        End If
                        If SchedulingFindTaskInChildren(sFindKey, sKey) Then
                            Return True
                        End If
                    Next i
                End If
            End If
        End Function

        ''' <summary>
        ''' Climbs the sParentKey chain from sTaskKey and returns True if any ancestor key equals
        ''' sFindKey. The climb ends when a key is not in mhTasks. When the recursive call returns
        ''' False, the function ends with its default value, False.
        ''' </summary>
        Protected Function SchedulingFindPredecessorInParents(ByVal sFindKey As String, _
                ByVal sTaskKey As String) As Boolean
            Dim oTask As TaskMgr
            Dim i As Long
            Dim sKey As String

            oTask = mhTasks(sTaskKey)
            If oTask Is Nothing Then
                Return False
            ElseIf StrComp(oTask.sParentKey, sFindKey) = 0 Then
                Return True
            ElseIf SchedulingFindPredecessorInParents(sFindKey, oTask.sParentKey) Then
                Return True
            End If
        End Function

        ''' <summary>
        ''' Dates one task after first dating its predecessors and, for a parent, its children.
        ''' sPlanDate starts at the project start date when scheduling forward or the project
        ''' complete date otherwise. Each predecessor then pushes it later or pulls it earlier
        ''' before SchedulingScheduleTask receives it. Cycles are reported only through ErrorString
        ''' and CircTaskKey.
        ''' </summary>
        Protected Sub SchedulingSetTaskDates(ByRef oTask As TaskMgr)

            ' A task already marked bScheduled returns before the visited-set check, so reaching a
            ' dated task along a second path is not treated as a cycle.
            If oTask.bScheduled Then Exit Sub

            Dim i As Long
            Dim sKey As String
            Dim oPredTask As TaskMgr
            Dim lLag As Long
            Dim sDate As String
            Dim sPlanDate As String
            Dim sPlanStart As String
            Dim sPlanComplete As String

            Dim lInWeeks As Long


            Dim sChildKey As String
            Dim oChildTask As TaskMgr

            Dim sProjectDate As Date
            Dim tPreservedPlanStart As Date = Nothing
            ' With a positive companyTimeZoneIndex, today is the company's local time; otherwise
            ' the server's Now is used.
            If Me.companyTimeZoneIndex > 0 Then
                sProjectDate = u.ToLocalTime(Now.ToUniversalTime, companyTimeZoneIndex, tzs, -1, #1/1/1900#)
            Else
                sProjectDate = Now
            End If

            Dim sPush As String
            Dim lCount As Long
            Dim bWorkAnyDay As Boolean

            If Me.miScheduleDirection = kFROM_PROJECT_START Then
                sPlanDate = Me.msProjectStartDate
                'if the planComp is blank let's set it to projectDate
                sPush = u.OverrideBlank(oTask.sPlanComplete, sProjectDate.ToShortDateString)

                Dim pushFirstDate As Boolean = False
                ' With auto-scheduling on and the project start already past, the earliest allowed
                ' date moves up to today.
                If Me.mbAutoScheduleProjects And (CDate(sPlanDate) < CDate(sProjectDate.ToShortDateString)) Then
                    pushFirstDate = True
                End If

                If Me.mbActualDateUpdatesPlan = False Then 'if project settings preserve planStart if actual start isn't blank
                    If Len(oTask.sActStart) > 0 Then
                        pushFirstDate = False
                        tPreservedPlanStart = oTask.sPlanStart
                    End If
                End If
                ' A task that has started, is not complete and has a plan complete date before
                ' today gets a new plan complete. It is built by stepping back one day from today
                ' and moving one day forward with moDayMgr.MoveDate. Its duration is then
                ' recomputed from the actual start to that new date.
                If Me.mbAutoScheduleTaskEndDate And (CDate(sPush) < CDate(sProjectDate.ToShortDateString)) Then
                    If Len(oTask.sActStart) > 0 And Len(oTask.sActComplete) = 0 Then
                        sPush = DateAdd(DateInterval.Day, -1, sProjectDate).ToShortDateString
                        sPush = Me.moDayMgr.MoveDate(CDate(sPush), 1, 1, oTask.bWorkAnyDay, False, False)
                        oTask.sPlanComplete = sPush
                        oTask.lDuration = moDayMgr.CalcDuration(CDate(oTask.sActStart), CDate(oTask.sPlanComplete), oTask.lDuration, oTask.bWorkAnyDay)
                    End If
                End If
                ' For tasks without bWorkAnyDay, the loop advances from today one day at a time
                ' until moDayMgr.IsWorkDay accepts the date, stopping after 500 steps. Tasks with
                ' bWorkAnyDay keep today.
                If pushFirstDate Then
                    Dim dt As Date
                    dt = sProjectDate
                    If Not oTask.bWorkAnyDay Then
                        Dim count As Integer = 0
                        While (Me.moDayMgr.IsWorkDay(dt, True, True, False) = False) And count < 500
                            dt = dt.AddDays(1)
                            count = count + 1
                        End While
                    End If
                    sPlanDate = dt.ToShortDateString
                End If
            Else
                sPlanDate = Me.msProjectCompleteDate
            End If

            sKey = oTask.sKey
            Dim sName As String = oTask.sTaskName

            ' If this task's key is already in the visited set, the recursion has come back to it
            ' through predecessors or children. A circular relationship is reported, and the task
            ' is not dated in this call.
            If Me.mhTaskProcessedInScheduling.ContainsKey(sKey) Then
                ErrorString = "Circular Relationship. ProjectKey:" & mlProjectKey & " TaskKey:" & sKey
                CircTaskKey = CLng(sKey)
            Else

                Me.mhTaskProcessedInScheduling.Add(sKey, sKey)
                'look for preds first to get the start date
                For i = 0 To oTask.alPreds.Count - 1
                    sKey = oTask.alPreds(i).sPredKey
                    If SchedulingIsValidTask(sKey) Then
                        oPredTask = mhTasks(sKey)
                        If Not oPredTask.bScheduled Then
                            SchedulingSetTaskDates(oPredTask)
                        End If
                    End If
                Next i

                'now look at child tasks
                If oTask.bParent Then
                    If oTask.alChildren.Count > 0 Then
                        Dim sKey2 As String
                        Dim oPredTask2 As TaskMgr
                        For i = 0 To oTask.alChildren.Count - 1
                            sKey2 = oTask.alChildren(i)
                            If SchedulingIsValidTask(sKey2) Then
                                oPredTask2 = mhTasks(sKey2)
                                If Not oPredTask2.bScheduled Then
                                    SchedulingSetTaskDates(oPredTask2)
                                End If
                            End If
                        Next

                        'May need to save some planned values
                        sPlanStart = "1/1/2050"
                        ' The start and complete seeds act as sentinels that any valid child's
                        ' dates replace through UtilDateMin and UtilDateMax.
                        sPlanComplete = "1/1/1900"
                        bWorkAnyDay = True
                        Dim lDuration As Long = 0

                        ' The parent spans its children: the earliest child plan start to the
                        ' latest child plan complete. Example: children running from day 3 to day
                        ' 7 and from day 5 to day 12 give the parent day 3 to day 12.
                        For i = 0 To oTask.alChildren.Count - 1
                            sKey2 = oTask.alChildren(i)
                            If SchedulingIsValidTask(sKey2) Then
                                oPredTask2 = mhTasks(sKey2)
                                sPlanStart = Me.UtilDateMin(oPredTask2.sPlanStart, sPlanStart)
                                sPlanComplete = Me.UtilDateMax(oPredTask2.sPlanComplete, sPlanComplete)
                                ' bWorkAnyDay stays True only if every valid child works any day,
                                ' and it also stays True when there is no valid child.
                                bWorkAnyDay = bWorkAnyDay And oPredTask2.bWorkAnyDay
                                If oPredTask2.lDuration > 0 Then
                                    ' lDuration takes the positive duration of the last valid
                                    ' child in list order rather than a sum. Durations 3, 0, 5 in
                                    ' that order give 5, and 5, 0, 3 give 3.
                                    lDuration = oPredTask2.lDuration
                                End If
                            End If
                        Next i
                        oTask.bWorkAnyDay = bWorkAnyDay
                        oTask.lDuration = lDuration
                        Me.SchedulingScheduleTask(sPlanDate, sPlanStart, _
                            sPlanComplete, oTask)

                        Me.SchedulingSetPercComp(oTask)
                    Else
                        ' A parent with an empty child list is scheduled as a zero-duration task,
                        ' with sPlanDate used for both start and complete.
                        Me.SchedulingScheduleTask(sPlanDate, sPlanDate, _
                            sPlanDate, 0, oTask)
                    End If


                End If

                If Not oTask.bParent Then

                    'Now move the end date out based on the predecessor's moved dates
                    Dim constrainedPred As Boolean = False
                    ' constrainedPred turns True once any valid predecessor has an lInWeeks value
                    ' of 1, and then stays True. constrainedLag is overwritten for each
                    ' predecessor, so after the loop it holds the lag sign of the last one only.
                    Dim constrainedLag As Boolean = False
                    For i = 0 To oTask.alPreds.Count - 1
                        Dim priorityConstraint As Boolean = False
                        sKey = oTask.alPreds(i).sPredKey
                        lLag = oTask.alPreds(i).lLag
                        ' The lInWeeks value is read as lDependOnPercent. Any nonzero value makes
                        ' the MoveDate calls below pass True for the work-any-day argument instead
                        ' of the task's own bWorkAnyDay.
                        Dim lDependOnPercent As Long = u.OverrideBlank(oTask.alPreds(i).lInWeeks, 0, "")

                        constrainedLag = lLag < 0
                        If SchedulingIsValidTask(sKey) Then

                            oPredTask = mhTasks(sKey)
                            If lDependOnPercent = 1 Then
                                priorityConstraint = True
                                If constrainedPred = False Then constrainedPred = True
                            End If
                            ' Scheduling forward starts from the predecessor's plan complete and
                            ' moves the absolute lag in the lag's direction. It adds one more day
                            ' forward if the predecessor has a positive duration, and only ever
                            ' pushes sPlanDate later. Example: a lag of -2 moves 2 days with
                            ' direction -1, then 1 day forward.
                            If Me.miScheduleDirection = kFROM_PROJECT_START Then
                                'calc the end date of the pred and shift ours out if ours is less by the number of days between

                                Dim lPriorCalendarConstraintDay As Integer
                                If lLag >= 0 Then
                                    lPriorCalendarConstraintDay = 1
                                Else
                                    lPriorCalendarConstraintDay = -1
                                End If
                                lLag = Math.Abs(lLag)
                                sDate = oPredTask.sPlanComplete
                                If lDependOnPercent <> 0 Then
                                    sDate = Me.moDayMgr.MoveDate(CDate(sDate), lLag, lPriorCalendarConstraintDay, True, True, False)
                                Else
                                    sDate = Me.moDayMgr.MoveDate(CDate(sDate), lLag, lPriorCalendarConstraintDay, oTask.bWorkAnyDay, False, False)
                                End If
                                If oPredTask.lDuration > 0 Then
                                    If lDependOnPercent <> 0 Then
                                        sDate = Me.moDayMgr.MoveDate(CDate(sDate), 1, 1, True, False, False)
                                    Else
                                        sDate = Me.moDayMgr.MoveDate(CDate(sDate), 1, 1, oTask.bWorkAnyDay, False, True)
                                    End If

                                End If

                                If CDate(sDate) > CDate(sPlanDate) Then
                                    sPlanDate = sDate
                                End If
                            Else
                                ' The backward case mirrors this from the predecessor's plan
                                ' start. The direction is inverted, so a negative lag moves
                                ' forward, and the extra day is taken backward. The result only
                                ' ever pulls sPlanDate earlier.
                                Dim lPriorCalendarConstraintDay As Integer
                                If lLag < 0 Then
                                    lPriorCalendarConstraintDay = 1
                                Else
                                    lPriorCalendarConstraintDay = -1
                                End If
                                lLag = Math.Abs(lLag)
                                sDate = oPredTask.sPlanStart
                                If lDependOnPercent <> 0 Then
                                    sDate = Me.moDayMgr.MoveDate(CDate(sDate), lLag, lPriorCalendarConstraintDay, True, True, False)
                                Else
                                    sDate = Me.moDayMgr.MoveDate(CDate(sDate), lLag, lPriorCalendarConstraintDay, oTask.bWorkAnyDay, False, False)
                                End If
                                If oPredTask.lDuration > 0 Then
                                    If lDependOnPercent <> 0 Then
                                        sDate = Me.moDayMgr.MoveDate(CDate(sDate), 1, -1, True, False, False)
                                    Else
                                        sDate = Me.moDayMgr.MoveDate(CDate(sDate), 1, -1, oTask.bWorkAnyDay, False, True)
                                    End If
                                End If

                                If CDate(sDate) < CDate(sPlanDate) Then
                                    sPlanDate = sDate
                                End If
                            End If
                        End If
                    Next
                    'Now get the cross project precessors
                    For Each pred As TaskMgr.CrossProjectPredecessor In oTask.alCrossProjectPreds
                        ' Cross-project predecessors always start from planComplete and only push
                        ' later, whatever the schedule direction. A negative lag maps to direction
                        ' -1, and a positive planDuration adds one more day forward.
                        sKey = pred.sPredKey
                        lLag = pred.lLag
                        Dim lPriorCalendarConstraintDay As Integer
                        If lLag < 0 Then
                            lPriorCalendarConstraintDay = -1
                        Else
                            lPriorCalendarConstraintDay = 1
                        End If
                        lLag = Math.Abs(lLag)
                        Dim predDate As Date = pred.planComplete
                        predDate = Me.moDayMgr.MoveDate(predDate, lLag, lPriorCalendarConstraintDay, oTask.bWorkAnyDay, False, False)
                        If pred.planDuration > 0 Then
                            predDate = Me.moDayMgr.MoveDate(predDate, 1, 1, oTask.bWorkAnyDay, False, False)
                        End If

                        If predDate > CDate(sPlanDate) Then
                            sPlanDate = predDate
                        End If
                    Next


                    ' A started task's preserved plan start beats an earlier computed date only
                    ' when all of these hold: scheduling is forward, there are no cross-project
                    ' predecessors, and the last lag is not negative. Otherwise
                    ' tPreservedPlanStart keeps the minimum Date default and the comparison is
                    ' False.
                    If Me.miScheduleDirection = kFROM_PROJECT_START And oTask.alCrossProjectPreds.Count = 0 Then
                        If tPreservedPlanStart > CDate(sPlanDate) And Not constrainedLag Then
                            sPlanDate = tPreservedPlanStart  'keep the plan start of a task that has already started
                        End If
                    End If

                    ' constrainedPred tells SchedulingScheduleTask whether any predecessor carried
                    ' an lInWeeks value of 1.
                    Me.SchedulingScheduleTask(sPlanDate, oTask, constrainedPred)


                Else

                    'if this is a parent task and there are predecessors, we have
                    'to make sure that the pred dates fall within the updated parent dates
                    If oTask.alCrossProjectPreds.Count > 0 Then
                        'Now get the cross project precessors
                        For Each pred As TaskMgr.CrossProjectPredecessor In oTask.alCrossProjectPreds
                            ' A parent is dated again here only when it has cross-project
                            ' predecessors. It uses the leaf rules, without the constrained flag.
                            ' Otherwise the dates it took from its children stand.
                            sKey = pred.sPredKey
                            lLag = pred.lLag
                            Dim lPriorCalendarConstraintDay As Integer
                            If lLag < 0 Then
                                lPriorCalendarConstraintDay = -1
                            Else
                                lPriorCalendarConstraintDay = 1
                            End If
                            lLag = Math.Abs(lLag)
                            Dim predDate As Date = pred.planComplete
                            predDate = Me.moDayMgr.MoveDate(predDate, lLag, lPriorCalendarConstraintDay, oTask.bWorkAnyDay, False, False)
                            If pred.planDuration > 0 Then
                                predDate = Me.moDayMgr.MoveDate(predDate, 1, 1, oTask.bWorkAnyDay, False, False)
                            End If

                            If predDate > CDate(sPlanDate) Then
                                sPlanDate = predDate
                            End If
                        Next
                        Me.SchedulingScheduleTask(sPlanDate, oTask, False)

                    End If


                End If
            End If

        End Sub

    End Class

End Namespace

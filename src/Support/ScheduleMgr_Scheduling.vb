' Schedules one task by filling in its plan start, plan complete and duration, in three overloads
' of SchedulingScheduleTask. The first derives those dates from the task's named constraint, the
' schedule direction, the earliest allowed date sMaxDate, any weekday constraint and the task's
' actual dates. The other two accept a plan start and complete from the caller. Every overload
' writes its results back into the passed TaskMgr, stamps it from the shared miScheduleOrder
' counter and ends with SchedulingSetTaskStatus. Dates travel as strings and are converted with
' CDate wherever they are compared or measured.
Imports WelneLio.Support

Namespace Support
Partial Public Class ScheduleMgr

    ''' <summary>
    ''' setInWeek picks how a weekday constraint is placed: within the same Sunday-to-Saturday week
    ''' as sMaxDate, or on the next matching day on or after it.
    ''' </summary>
    Protected Sub SchedulingScheduleTask(ByVal sMaxDate As String, ByRef oTask As TaskMgr, _
                    Optional ByVal setInWeek As Boolean = False)
        Dim bActStart As Boolean = True
        Dim bActComplete As Boolean = True
        Dim sConstraint As String
        Dim sConstraintDate As String = ""
        Dim lDuration As Long
        Dim bWorkAnyDay As Boolean
        Dim sPlanStart As String = ""
        Dim sPlanComplete As String = ""
        Dim setDayMaxDate As Boolean = False

        'Verify that the task has an actual start
        '******************************************************************
        If Len(oTask.sActStart) = 0 Then bActStart = False
        'see if the actual date updates the plan
        If Not mbActualDateUpdatesPlan Then bActStart = False
        ' Recurring tasks never take their actual dates into the plan, even when actual dates
        ' update the plan.
        If oTask.recurringFreq > 0 Then bActStart = False
        '******************************************************************

        'Verify that the task has an actual complete
        '******************************************************************
        If Len(oTask.sActComplete) = 0 Then bActComplete = False
        'see if the actual date updates the plan
        If Not mbActualDateUpdatesPlan Then bActComplete = False
        If oTask.recurringFreq > 0 Then bActComplete = False
        '******************************************************************
        If logActualDateUpdate And bActStart Then
            ' Only logs; it has no effect on the dates computed below.
            LogMessage("bActStart = True. mbActualDateUpdatesPlan = " + mbActualDateUpdatesPlan.ToString() + ". companyActualDateUpdatesPlan = " + companyActualDateUpdatesPlan.ToString() + ". TaskKey = " + oTask.lTaskKey.ToString, True)
        End If


        '! Constraint date handling takes place here.
        '******************************************************************
        sConstraint = UtilNamedConstraint(oTask.iTaskConstraint)
        sConstraintDate = oTask.sConstraintDate
        lDuration = oTask.lDuration
        bWorkAnyDay = oTask.bWorkAnyDay
        Dim constraintDayOfTheWeek As Long = oTask.iConstraintDayOfTheWeek
        Dim sDayMaxDate As Date
        ' A value of zero means the task has no weekday constraint. A value of 1 maps to DayOfWeek
        ' 0 (Sunday), so 7 maps to Saturday.
        If constraintDayOfTheWeek > 0 Then
            setDayMaxDate = True
            sDayMaxDate = u.ParseStringToDate(sMaxDate, -1)
            If setInWeek Then
                ' Subtracting DayOfWeek moves the date back to the Sunday of its week. For
                ' example, a Wednesday (3) with a constraint of 5 goes back three days to Sunday,
                ' then forward four days to Thursday (4).
                sDayMaxDate = sDayMaxDate.AddDays(-sDayMaxDate.DayOfWeek)
                While sDayMaxDate.DayOfWeek <> constraintDayOfTheWeek - 1
                    sDayMaxDate = sDayMaxDate.AddDays(1)
                End While
                If Not bWorkAnyDay Then
                    While Not moDayMgr.IsWorkDay(sDayMaxDate, True, False, False)
                        ' Inside the week, a non-working target is moved back whole weeks. This
                        ' keeps the same weekday without going past the original week's end.
                        sDayMaxDate = sDayMaxDate.AddDays(-7)
                    End While
                End If
            Else
                ' This walk includes sMaxDate itself, so a date already on the target weekday
                ' stays unchanged.
                While sDayMaxDate.DayOfWeek <> constraintDayOfTheWeek - 1
                    sDayMaxDate = sDayMaxDate.AddDays(1)
                End While
                If Not bWorkAnyDay Then
                    While Not moDayMgr.IsWorkDay(sDayMaxDate, True, True, False)
                        ' Outside week mode, a non-working target moves forward a week at a time,
                        ' so the result is never earlier than sMaxDate.
                        sDayMaxDate = sDayMaxDate.AddDays(7)
                    End While
                End If
            End If
        End If
        ' This block only validates or defaults the constraint date against the project's bounds.
        ' The weekday-adjusted date is applied only here, for As Soon As Possible in forward
        ' scheduling; every other case keeps the original sMaxDate.
        If miScheduleDirection = kFROM_PROJECT_START Then
            '! Forward Scheduling.
            Select Case sConstraint
                Case "As Soon As Possible"
                    If setDayMaxDate Then sMaxDate = u.OverrideBlank(sDayMaxDate)
                    sConstraintDate = sMaxDate
                Case "Must Start On", "Start No Earlier Than", "Start No Later Than"
                    If Len(sConstraintDate) = 0 Then
                        sConstraintDate = sMaxDate
                    Else
                        ' A start constraint that falls before the project start is replaced by
                        ' sMaxDate.
                        If CDate(sConstraintDate) < CDate(msProjectStartDate) Then sConstraintDate = sMaxDate
                    End If
                Case "Must Finish On", "Finish No Earlier Than", "Finish No Later Than"
                    If Len(sConstraintDate) = 0 Then
                        sConstraintDate = sMaxDate
                    Else
                        Dim projEndDate As Date = CDate(moDayMgr.FindNextDate(lDuration, CDate(msProjectStartDate), 1, bWorkAnyDay))
                        If CDate(sConstraintDate) < projEndDate Then

                        End If
                    End If
            End Select
        Else
            '! Backward Scheduling.
            Select Case sConstraint
                Case "As Late As Possible"
                    sConstraintDate = sMaxDate
                Case "Must Start On", "Start No Earlier Than", "Start No Later Than"
                    If Len(sConstraintDate) = 0 Then
                        sConstraintDate = sMaxDate
                    Else
                        ' A start constraint later than the latest start that still fits the
                        ' duration before the project complete date is replaced by sMaxDate.
                        If CDate(sConstraintDate) > CDate(moDayMgr.FindNextDate(lDuration, CDate(msProjectCompleteDate), -1, bWorkAnyDay)) Then sConstraintDate = sMaxDate
                    End If
                Case "Must Finish On", "Finish No Earlier Than", "Finish No Later Than"
                    If Len(sConstraintDate) = 0 Then
                        sConstraintDate = sMaxDate
                    Else
                        ' A finish constraint after the project complete date is replaced by
                        ' sMaxDate.
                        If CDate(sConstraintDate) > CDate(msProjectCompleteDate) Then sConstraintDate = sMaxDate
                    End If
            End Select
        End If
        '******************************************************************

        '! Determine possible start and complete dates based on constraints.
        '******************************************************************
        Select Case sConstraint
            ' This step fills only the end that the constraint anchors: a start for start-type
            ' constraints, a complete for finish-type ones. The other end is derived in the next
            ' block.
            Case "As Soon As Possible"
                'Possible Plan Start....
                sPlanStart = sMaxDate
            Case "Must Start On"
                sPlanStart = sConstraintDate
            Case "Start No Earlier Than"
                ' The later of the two dates is used. For example, a constraint of 5 March and an
                ' sMaxDate of 8 March give a start of 8 March.
                sPlanStart = UtilDateMax(sConstraintDate, sMaxDate)
            Case "Start No Later Than"
                sPlanStart = UtilDateMin(sConstraintDate, sMaxDate)
            Case "As Late As Possible"
                'Possible End date...
                'If the constraint is As Late As Possible, this is the plan end at this stage.
                sPlanComplete = sMaxDate
            Case "Must Finish On"
                sPlanComplete = sConstraintDate
            Case "Finish No Earlier Than"
                If bActStart Then
                    Dim iDuration As Integer
                    If CDate(oTask.sActStart) > CDate(sConstraintDate) Then
                        ' When work began after the constraint date, the elapsed span runs from
                        ' the actual start to sMaxDate. Otherwise it runs to whichever is later,
                        ' the constraint date or sMaxDate.
                        iDuration = CInt(moDayMgr.CalcDuration(CDate(oTask.sActStart), CDate(sMaxDate), lDuration, bWorkAnyDay))
                    ElseIf CDate(sConstraintDate) > CDate(sMaxDate) Then
                        iDuration = CInt(moDayMgr.CalcDuration(CDate(oTask.sActStart), CDate(sConstraintDate), lDuration, bWorkAnyDay))
                    Else
                        iDuration = CInt(moDayMgr.CalcDuration(CDate(oTask.sActStart), CDate(sMaxDate), lDuration, bWorkAnyDay))
                    End If
                    ' The longer of the stored duration and the measured span is used, so a task
                    ' that has already run longer than planned is not shortened.
                    If lDuration > iDuration Then
                        sPlanComplete = moDayMgr.FindNextDate(lDuration, CDate(oTask.sActStart), 1, bWorkAnyDay)
                    Else
                        sPlanComplete = moDayMgr.FindNextDate(iDuration, CDate(oTask.sActStart), 1, bWorkAnyDay)
                    End If
                    ' The finish is never earlier than the constraint date.
                    sPlanComplete = UtilDateMax(sConstraintDate, sPlanComplete)
                Else
                    ' Without an actual start, the finish is sMaxDate plus the duration, but no
                    ' earlier than the constraint date.
                    sPlanComplete = moDayMgr.FindNextDate(lDuration, CDate(sMaxDate), 1, bWorkAnyDay)
                    sPlanComplete = UtilDateMax(sConstraintDate, sPlanComplete)
                End If
            Case "Finish No Later Than"
                sPlanComplete = moDayMgr.FindNextDate(lDuration, CDate(sMaxDate), 1, bWorkAnyDay)
                ' The finish is the earlier of the constraint date and sMaxDate plus the duration.
                sPlanComplete = UtilDateMin(sConstraintDate, sPlanComplete)
            Case "Duration Of Project"
                ' Duration Of Project pins one end to the project's own start or complete date,
                ' depending on direction.
                If miScheduleDirection = kFROM_PROJECT_START Then
                    sPlanStart = msProjectStartDate
                Else
                    sPlanComplete = msProjectCompleteDate
                End If
        End Select
        '******************************************************************

        '! Using the actual dates and the possible dates we calculate the start/end date pair.
        '******************************************************************
        Select Case sConstraint
            Case "As Soon As Possible", "Must Start On", "Start No Earlier Than", "Start No Later Than"
                ' An actual start replaces the derived start. An actual complete then fixes the
                ' finish, and the duration is re-measured from the two dates.
                If bActStart Then sPlanStart = oTask.sActStart
                'Get Plan Complete date
                If bActComplete Then
                    'NOTE: We know that the act complete is valid. That is, later than the act start
                    sPlanComplete = oTask.sActComplete
                    lDuration = moDayMgr.CalcDuration(CDate(sPlanStart), CDate(sPlanComplete), lDuration, bWorkAnyDay)
                Else
                    Dim sStart As String = sPlanStart
                    If Not bWorkAnyDay Then
                        ' A start on a non-working day is first moved with FindNextDate before the
                        ' duration is counted from it.
                        If Not moDayMgr.IsWorkDay(CDate(sStart), True, True, False) Then sStart = moDayMgr.FindNextDate(2, CDate(sStart), 1, bWorkAnyDay)
                    End If
                    sPlanComplete = moDayMgr.FindNextDate(lDuration, CDate(sStart), 1, bWorkAnyDay)
                End If
            Case "As Late As Possible", "Must Finish On", "Finish No Earlier Than", "Finish No Later Than"
                ' For finish-anchored constraints, an actual complete overrides the finish. An
                ' actual start then re-measures the duration; without one, the start is counted
                ' back from the finish.
                If bActComplete Then sPlanComplete = oTask.sActComplete
                If bActStart Then
                    sPlanStart = oTask.sActStart
                    lDuration = moDayMgr.CalcDuration(CDate(sPlanStart), CDate(sPlanComplete), lDuration, bWorkAnyDay)
                Else
                    sPlanStart = moDayMgr.FindNextDate(lDuration, CDate(sPlanComplete), -1, bWorkAnyDay)
                End If
            Case "Duration Of Project"
                If miScheduleDirection = kFROM_PROJECT_START Then
                    ' An empty project complete date is replaced by the date returned from
                    ' UtilCalcMinMaxProjectDate.
                    If msProjectCompleteDate.Length = 0 Then
                        sPlanComplete = CStr(UtilCalcMinMaxProjectDate(True))
                    Else
                        sPlanComplete = msProjectCompleteDate
                    End If
                    lDuration = moDayMgr.CalcDuration(CDate(sPlanStart), CDate(sPlanComplete), lDuration, bWorkAnyDay)
                Else
                    If msProjectStartDate.Length = 0 Then
                        sPlanStart = CStr(UtilCalcMinMaxProjectDate(False))
                    Else
                        sPlanStart = msProjectStartDate
                    End If
                    lDuration = moDayMgr.CalcDuration(CDate(sPlanStart), CDate(sPlanComplete), lDuration, bWorkAnyDay)
                End If
        End Select
        '******************************************************************

        '! If the possible end date is less than the possible start date, then set both dates to the start date.
        '******************************************************************
        If CDate(sPlanStart) > CDate(sPlanComplete) Then
            sPlanComplete = sPlanStart
            lDuration = 0
        End If

        '! Task is scheduled.
        oTask.sMaxDate = sMaxDate
        oTask.sConstraintDate = sConstraintDate
        oTask.sPlanStart = sPlanStart
        oTask.sPlanComplete = sPlanComplete
        oTask.lDuration = lDuration
        oTask.bScheduled = True
        ' The counter is shared by all three overloads. The stamped iScheduleOrder therefore
        ' records the order in which tasks were scheduled within this manager.
        miScheduleOrder += 1
        oTask.iScheduleOrder = miScheduleOrder
        ' Status is set last, after all dates and the duration are final.
        SchedulingSetTaskStatus(oTask)
        '******************************************************************
    End Sub

    ''' <summary>
    ''' The caller supplies the plan dates. Only the duration is recomputed, measured between those
    ''' dates.
    ''' </summary>
    Protected Sub SchedulingScheduleTask(ByVal sMaxDate As String, ByVal sPlanStart As String, ByVal sPlanComplete As String, ByRef oTask As TaskMgr)

        If CDate(sPlanStart) > CDate(sPlanComplete) Then
            ' A reversed pair is replaced by the project start date for both ends, not by the
            ' supplied start.
            sPlanStart = msProjectStartDate
            sPlanComplete = msProjectStartDate
        End If
        Dim lDuration As Long
        Dim bWorkAnyDay As Boolean = oTask.bWorkAnyDay

        lDuration = oTask.lDuration
        lDuration = moDayMgr.CalcDuration(CDate(sPlanStart), CDate(sPlanComplete), lDuration, bWorkAnyDay)

        miScheduleOrder += 1
        oTask.sMaxDate = sMaxDate
        oTask.sPlanStart = sPlanStart
        oTask.sPlanComplete = sPlanComplete
        oTask.lDuration = lDuration
        oTask.bScheduled = True
        oTask.iScheduleOrder = miScheduleOrder
        ' Parent tasks are reset to the default constraint with sMaxDate as the constraint date,
        ' and their actual dates are cleared.
        If oTask.bParent Then
            oTask.iTaskConstraint = kDEFAULTCONSTRAINT
            oTask.sConstraintDate = sMaxDate
            oTask.sActComplete = ""
            oTask.sActStart = ""
        End If
        SchedulingSetTaskStatus(oTask)
    End Sub

    ''' <summary>
    ''' The duration is stored exactly as passed, even when a reversed pair is collapsed to the
    ''' project start date. The constraint date is set to sMaxDate for every task, not only for
    ''' parents.
    ''' </summary>
    Protected Sub SchedulingScheduleTask(ByVal sMaxDate As String, ByVal sPlanStart As String, ByVal sPlanComplete As String, ByVal lDuration As Long, ByRef oTask As TaskMgr)

        If CDate(sPlanStart) > CDate(sPlanComplete) Then
            sPlanStart = msProjectStartDate
            sPlanComplete = msProjectStartDate
        End If

        miScheduleOrder += 1
        oTask.sMaxDate = sMaxDate
        oTask.sConstraintDate = sMaxDate
        oTask.sPlanStart = sPlanStart
        oTask.sPlanComplete = sPlanComplete
        oTask.lDuration = lDuration
        oTask.bScheduled = True
        oTask.iScheduleOrder = miScheduleOrder
        If oTask.bParent Then
            oTask.iTaskConstraint = kDEFAULTCONSTRAINT
            oTask.sConstraintDate = sMaxDate
            oTask.sActComplete = ""
            oTask.sActStart = ""
        End If
        SchedulingSetTaskStatus(oTask)
    End Sub
End Class
End Namespace

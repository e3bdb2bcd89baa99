' Restructures a project's task outline in memory and keeps the fields derived from it consistent.
' MoveTask, MoveTaskIn and MoveTaskOut reload the task set (MoveTaskOut always, the others only
' when mbDBInterfaceRequired is set) and call LoadChildren. They then change a task's parent key
' and display order and run a common tail: schedule flag propagation up the ancestor chain,
' expense tracking validation, recomputation of money task flags and budget task keys, a circular
' predecessor check, renumbering of the whole tree through UISetProjectOrder, and writing back
' through SchedulingUpdateTasks. All of these share mhTasks, keyed by task key strings, and report
' failures through ErrorString, which the methods that report errors clear on entry. Fractional or
' large display orders such as +0.5 or 1000 only position a task among its siblings until
' UISetProjectOrder rewrites every level to consecutive whole numbers.
Namespace Support
Partial Public Class ScheduleMgr

    ''' <summary>
    ''' Recursively copies a parent task's predecessors onto each child and then onto deeper
    ''' descendants. With bEffectivePredecessors set, the alEffPreds entries are copied and True is
    ''' passed to AddPredecessor. Otherwise the alPreds entries are copied with False, plus the
    ''' cross-project predecessors. Each copied entry keeps its key, lag and week setting.
    ''' </summary>
    Protected Sub SchedulingPushPredecessorDown(ByRef oParent As TaskMgr, Optional ByVal bEffectivePredecessors As Boolean = False)

        'the goal of this method is to take predecessors that have
        ' been assigned to a parent task and push them down so
        ' that they are actually assigned to the child tasks of
        ' that parent task
        If Not oParent.bParent Then Exit Sub
        ' The early exit tests the list the chosen mode will copy, but a non-empty cross-project
        ' list keeps the method going in both modes, although only the normal mode copies that
        ' list.
        If bEffectivePredecessors = True Then
            If oParent.alEffPreds.Count = 0 And _
                oParent.alCrossProjectPreds.Count = 0 Then Exit Sub
        Else
            If oParent.alPreds.Count = 0 And _
                oParent.alCrossProjectPreds.Count = 0 Then Exit Sub
        End If
        ' A task flagged as a parent that has no children loaded leaves nothing to push to.
        If oParent.alChildren.Count = 0 Then Exit Sub

        Dim lCounter As Long
        Dim sPredKey As String
        Dim lLag As Long
        Dim lInWeeks As Long

        Dim lChildCount As Long
        Dim sChildTaskKey As String
        Dim oChildTask As TaskMgr

        For lChildCount = 0 To oParent.alChildren.Count - 1

            sChildTaskKey = CStr(oParent.alChildren(lChildCount))
            ' Child keys from alChildren are looked up in mhTasks, and the child object found
            ' there is modified directly.
            oChildTask = mhTasks(sChildTaskKey)

            If bEffectivePredecessors = True Then

                For lCounter = 0 To oParent.alEffPreds.Count - 1

                    sPredKey = CStr(oParent.alEffPreds(lCounter).sPredKey)
                    lLag = CLng(oParent.alEffPreds(lCounter).lLag)
                    lInWeeks = CLng(oParent.alEffPreds(lCounter).lInWeeks)
                    oChildTask.AddPredecessor(sPredKey, lLag, lInWeeks, True, -1)

                Next lCounter

                ' Recursing into the child carries the push one level further; the call returns at
                ' once for a child that is not flagged bParent.
                SchedulingPushPredecessorDown(oChildTask, bEffectivePredecessors)

            Else

                For lCounter = 0 To oParent.alPreds.Count - 1

                    sPredKey = CStr(oParent.alPreds(lCounter).sPredKey)
                    lLag = CLng(oParent.alPreds(lCounter).lLag)
                    lInWeeks = CLng(oParent.alPreds(lCounter).lInWeeks)
                    oChildTask.AddPredecessor(sPredKey, lLag, lInWeeks, False, -1)

                Next lCounter

                If oParent.alCrossProjectPreds.Count > 0 Then
                    For lCounter = 0 To oParent.alCrossProjectPreds.Count - 1

                        Dim oPred As Object

                        oPred = oParent.alCrossProjectPreds(lCounter)

                        ' Empty slots in the cross-project list are skipped; each remaining entry
                        ' gives the child its key, lag, plan start, plan completion and plan
                        ' duration.
                        If Not oPred Is Nothing Then
                            With oPred
                                oChildTask.addCrossProjectPredecessor(.sPredKey, .lLag, .planStart, .planComplete, .planDuration)
                            End With
                        End If
                    Next
                End If

                SchedulingPushPredecessorDown(oChildTask, bEffectivePredecessors)

            End If

        Next lChildCount

    End Sub

    ''' <summary>
    ''' Returns True only when mhTasks exists, holds tasks and yields a non-null task for sKey; any
    ''' exception raised by the lookup is reported as an invalid key.
    ''' </summary>
    Protected Function SchedulingIsValidTask(ByVal sKey As String) As Boolean
        If mhTasks Is Nothing Then Return False
        If mhTasks.Count = 0 Then Return False
        Try
            Dim oTask As TaskMgr
            oTask = mhTasks.Item(sKey)
            If oTask Is Nothing Then Return False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves a task relative to a target task and recomputes the outline. With no target, the task
    ''' goes to the top level at order 0, ahead of the renumbered tasks that start at 1. A summary
    ''' target (type 1) takes the task as a child. Any other target gets the task placed after it at
    ''' the target's order plus 0.5. The exception is when that target is the last of its siblings
    ''' and the call is not from the detail page: then the task moves one level out, after the
    ''' target's parent.
    ''' </summary>
    Public Function MoveTask(ByVal lProjectKey As Long, ByVal lMoveTaskKey As Long, ByVal lTargetTaskKey As Long, ByVal iTrackBudget As Integer, ByVal iScheduleTask As Integer, Optional ByVal bFromTaskDetailPage As Boolean = False) As Boolean

        ErrorString = ""
        Dim sMoveTaskKey As String = ""
        Dim sTargetTaskKey As String = ""
        Dim sOldParentTaskKey As String = ""
        Dim sNewParentTaskKey As String = ""
        Dim dNewDisplayOrder As Double
        Dim dTargetMaxDisplayOrder As Double
        Dim dTargetTaskDisplayOrder As Double
        Dim iTargetTaskType As Integer
        Dim oMoveTask As TaskMgr
        Dim oTargetTask As TaskMgr
        Dim sTargetParentTaskKey As String = ""


        sMoveTaskKey = lMoveTaskKey.ToString
        sTargetTaskKey = lTargetTaskKey.ToString
        ' A target key of 0 means no target; the string is blanked so it matches the empty parent
        ' key that marks top-level tasks.
        If sTargetTaskKey = "0" Then sTargetTaskKey = ""

        ' Without the flag, the tasks already held in mhTasks are used as they are.
        If mbDBInterfaceRequired Then
            LoadViews(lProjectKey)
            LoadTasks(False)
        End If
        If mhTasks.Count = 0 Then Return False
        ' LoadChildren runs before any lookup that reads alChildren, such as
        ' UIGetMaxChildDisplayOrder below.
        LoadChildren()


        oMoveTask = mhTasks.Item(sMoveTaskKey)
        If oMoveTask Is Nothing Then
            ErrorString = "The task to move could not be found"
            Return False
        End If

        ' The old parent key is kept so the circular predecessor check can be skipped when the
        ' parent does not change.
        sOldParentTaskKey = oMoveTask.sParentKey

        If lTargetTaskKey = 0 Then
            'task is moved to blank level 0
            sNewParentTaskKey = ""
            dNewDisplayOrder = 0
        Else
            oTargetTask = mhTasks.Item(sTargetTaskKey)
            If oTargetTask Is Nothing Then
                ErrorString = "The target task could not be found"
                Return False
            End If

            'make sure that this move doesn't create a circular list
            If SchedulingFindTaskInChildren(sTargetTaskKey, sMoveTaskKey) Then
                ErrorString = "You cannot move a task to one of its subtasks"
                Return False
            End If

            'determine the new parent key

            'actually, make it the target task's parent key
            sTargetParentTaskKey = oTargetTask.sParentKey
            dTargetTaskDisplayOrder = oTargetTask.dDisplayOrder
            iTargetTaskType = oTargetTask.iTaskType

            ' The largest order among the target's siblings shows whether the target is the last
            ' of its level; for example, siblings ordered 1, 2, 3 give 3.
            dTargetMaxDisplayOrder = UIGetMaxChildDisplayOrder(sTargetParentTaskKey)

            ' Type 1 marks a summary task, which becomes the new parent instead of a sibling.
            If iTargetTaskType = 1 Then
                sNewParentTaskKey = sTargetTaskKey

                If bFromTaskDetailPage = True Then
                    ' 1000 places the task after existing children numbered from 1 (for parents
                    ' with fewer than 1000 children), while 0 places it before all of them.
                    dNewDisplayOrder = 1000
                Else
                    dNewDisplayOrder = 0
                End If
            Else
                ' Example: a target at order 2 whose siblings reach 3 gives a new order of 2.5
                ' under the same parent, which lies between the target's 2 and the following
                ' sibling's 3.
                If (bFromTaskDetailPage = True) Or (dTargetTaskDisplayOrder < dTargetMaxDisplayOrder) Then
                    sNewParentTaskKey = sTargetParentTaskKey
                    dNewDisplayOrder = dTargetTaskDisplayOrder + 0.5
                Else

                    ' The target is the last sibling, so the task goes out a level: it becomes a
                    ' sibling of the target's parent and follows it, so a parent at order 4 gives
                    ' 4.5. At the top level there is no outer level, so the task simply follows
                    ' the target.
                    If Len(sTargetParentTaskKey) > 0 Then
                        Dim oTargetParentTask As TaskMgr
                        oTargetParentTask = mhTasks.Item(sTargetParentTaskKey)
                        If oTargetParentTask Is Nothing Then
                            ErrorString = "The parent task of the target task could not be found"
                            Return False
                        End If
                        sNewParentTaskKey = oTargetParentTask.sParentKey
                        dNewDisplayOrder = oTargetParentTask.dDisplayOrder + 0.5
                    Else
                        sNewParentTaskKey = ""
                        dNewDisplayOrder = dTargetTaskDisplayOrder + 0.5
                    End If
                End If
            End If
        End If

        ' LoadChildren is called again right after the parent key changes and before the checks
        ' that walk alChildren; a later failure returns False with these in-memory changes left in
        ' place.
        oMoveTask.sParentKey = sNewParentTaskKey

        LoadChildren()
        oMoveTask.dDisplayOrder = dNewDisplayOrder
        oMoveTask.iScheduleTask = iScheduleTask
        ' A scheduled task marks itself and every ancestor as scheduled through UISetFlagUp.
        If iScheduleTask = 1 Then
            UISetFlagUp(sMoveTaskKey, True, 1)
        End If

        ' Validation happens before iTrackBudget is stored, and UISetTrackBudgetOK leaves the
        ' reason in ErrorString. Money flags and budget task keys are then recomputed because they
        ' derive from every task's iTrackBudget.
        If Not UISetTrackBudgetOK(sMoveTaskKey, iTrackBudget) Then
            Return False
        End If
        oMoveTask.iTrackBudget = iTrackBudget
        UISetMoneyTasks()
        UISetBudgetTaskKeys()

        ' The circular predecessor check only runs when the parent changed; otherwise the stored
        ' invalid predecessor list is cleared.
        If sOldParentTaskKey <> sNewParentTaskKey Then
            If Not CircDetectCircularPredecessorSafe(sMoveTaskKey) Then
                ErrorString = "This operation would create a circular predecessor relationship"
                Return False
            End If
        Else
            'should be okay
            msInvalidPreds = ""
        End If

        ' Renumbering from the root replaces the fractional, 0 or 1000 orders with consecutive
        ' whole numbers per level and refreshes project order and level.
        UISetProjectOrder("", 0, 0)
        If mbDBInterfaceRequired Then
            ' Circular predecessors are removed and the tasks written back only when
            ' mbDBInterfaceRequired is set.
            CircRemoveCircularPredecessors()
            SchedulingUpdateTasks(lProjectKey)
        End If

        ' From the detail page, a non-summary target (type 2) is followed by MoveTaskIn. That
        ' method nests the moved task under the sibling whose order is one less than its own.
        ' Because the task was placed right after the target, that sibling is expected to be the
        ' target, which then becomes a summary task.
        If (bFromTaskDetailPage = True) And (iTargetTaskType = 2) Then
            Return MoveTaskIn(lProjectKey, lMoveTaskKey)
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns the highest display order among the children of sParentKey, or among top-level tasks
    ''' when the key is empty or "0"; it returns 0 when there are no such tasks or the parent is not
    ''' found. Here a parent key of "0" also counts as top level, whereas the other methods in this
    ''' class test only for an empty key.
    ''' </summary>
    Private Function UIGetMaxChildDisplayOrder(ByVal sParentKey As String) As Double

        Dim dTargetMaxDisplayOrder As Double = 0
        Dim oParent As TaskMgr, oChild As TaskMgr
        Dim lChildCounter As Long, sTaskKey As String

        If Len(sParentKey) = 0 Or sParentKey = "0" Then
            Dim oTask As TaskMgr
            Dim eTasks As IDictionaryEnumerator
            eTasks = mhTasks.GetEnumerator
            While eTasks.MoveNext
                oTask = CType(eTasks.Value, TaskMgr)
                If Len(oTask.sParentKey) = 0 Or oTask.sParentKey = "0" Then
                    If oTask.dDisplayOrder > dTargetMaxDisplayOrder Then dTargetMaxDisplayOrder = oTask.dDisplayOrder
                End If
            End While
            Return dTargetMaxDisplayOrder
        End If
        oParent = CType(mhTasks.Item(sParentKey), TaskMgr)

        If oParent Is Nothing Then Return dTargetMaxDisplayOrder
        If oParent.alChildren.Count = 0 Then Return dTargetMaxDisplayOrder

        For lChildCounter = 0 To oParent.alChildren.Count - 1
            sTaskKey = CStr(oParent.alChildren(lChildCounter))
            oChild = CType(mhTasks.Item(sTaskKey), TaskMgr)
            If Not oChild Is Nothing Then
                If oChild.dDisplayOrder > dTargetMaxDisplayOrder Then dTargetMaxDisplayOrder = oChild.dDisplayOrder
            End If
        Next

        Return dTargetMaxDisplayOrder

    End Function


    ''' <summary>
    ''' Indents a task under its preceding sibling, the one whose display order is exactly one less,
    ''' and appends it at order 1000 after that sibling's children. The exact match relies on the
    ''' level being numbered consecutively, as UISetProjectOrder leaves it; for example, a task at 3
    ''' is nested under the sibling at 2.
    ''' </summary>
    Public Function MoveTaskIn(ByVal lProjectKey As Long, ByVal lMoveTaskKey As Long) As Boolean

        ErrorString = ""
        Dim sMoveTaskKey As String = lMoveTaskKey.ToString

        If mbDBInterfaceRequired Then
            LoadViews(lProjectKey)
            LoadTasks(False)
        End If
        If mhTasks.Count = 0 Then Return False
        LoadChildren()

        Dim oMoveTask As TaskMgr
        Dim dMoveTaskDisplayOrder As Double
        oMoveTask = CType(mhTasks.Item(sMoveTaskKey), TaskMgr)
        If oMoveTask Is Nothing Then
            ErrorString = "The task to move could not be found"
            Return False
        End If
        dMoveTaskDisplayOrder = oMoveTask.dDisplayOrder

        ' Order 1 is the first task of its level, so there is no preceding sibling to nest under.
        If dMoveTaskDisplayOrder = 1 Then
            ErrorString = "This task cannot be pushed in, it is already the first one under a summary task"
            Return False
        End If

        'find a new parent key
        Dim sMoveTaskParentKey As String = oMoveTask.sParentKey
        Dim sNewParentTaskKey As String
        Dim bFound As Boolean
        ' With a parent key, only that parent's children are searched; otherwise every task with
        ' an empty parent key is scanned.
        If Len(sMoveTaskParentKey) > 0 Then
            'get the parent task
            Dim oMoveTaskParent As TaskMgr

            oMoveTaskParent = CType(mhTasks.Item(sMoveTaskParentKey), TaskMgr)
            If oMoveTaskParent Is Nothing Then
                ErrorString = "The parent task could not be found"
                Return False
            End If

            If oMoveTaskParent.alChildren.Count = 0 Then
                'this should never happen
                Return True
            End If

            Dim oTask As TaskMgr
            For lChildCounter As Integer = 0 To oMoveTaskParent.alChildren.Count - 1
                sNewParentTaskKey = CStr(oMoveTaskParent.alChildren(lChildCounter))
                oTask = CType(mhTasks.Item(sNewParentTaskKey), TaskMgr)
                If Not oTask Is Nothing Then
                    If oTask.dDisplayOrder = dMoveTaskDisplayOrder - 1 Then
                        bFound = True
                        Exit For
                    End If
                End If
            Next
        Else
            Dim eTasks As IDictionaryEnumerator
            Dim oTask As TaskMgr
            eTasks = mhTasks.GetEnumerator
            While eTasks.MoveNext
                oTask = CType(eTasks.Value, TaskMgr)
                If Len(oTask.sParentKey) = 0 Then
                    sNewParentTaskKey = oTask.sKey
                    Dim oTask2 As TaskMgr
                    oTask2 = CType(mhTasks.Item(sNewParentTaskKey), TaskMgr)
                    If Not oTask2 Is Nothing Then
                        If oTask2.dDisplayOrder = dMoveTaskDisplayOrder - 1 Then
                            bFound = True
                            Exit While
                        End If
                    End If
                End If
            End While
        End If


        'found a task in the same level with the correct sort key
        'which sort key should be one less than that of the move task
        If bFound = False Then
            ErrorString = "The new parent task could not be found"
            Return False
        End If

        Dim oNewParentTask As TaskMgr
        oNewParentTask = CType(mhTasks.Item(sNewParentTaskKey), TaskMgr)

        'make sure that it is flagged as a summary task
        oNewParentTask.iTaskType = 1
        ' The sibling becomes a summary task before the move, because it may have had no children
        ' until now.
        oNewParentTask.bParent = True

        'get right just above, assign the new parent key
        'and the new display order
        oMoveTask.sParentKey = sNewParentTaskKey
        ' 1000 puts the task after the new parent's existing children until the level is
        ' renumbered.
        oMoveTask.dDisplayOrder = 1000

        LoadChildren()
        If oMoveTask.iScheduleTask = 1 Then
            UISetFlagUp(sMoveTaskKey, True, 1)
        End If

        If Not UISetTrackBudgetOK(sMoveTaskKey, oMoveTask.iTrackBudget) Then
            Return False
        End If
        UISetMoneyTasks()
        UISetBudgetTaskKeys()

        ' Unlike MoveTask, the circular check always runs here, because this move always changes
        ' the parent.
        If Not CircDetectCircularPredecessorSafe(sMoveTaskKey) Then
            ErrorString = "This operation would create a circular predecessor relationship"
            Return False
        End If

        UISetProjectOrder("", 0, 0)
        If mbDBInterfaceRequired Then
            CircRemoveCircularPredecessors()
            SchedulingUpdateTasks(lProjectKey)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Outdents a task: it becomes a sibling of its former parent, directly after it, and takes the
    ''' siblings that followed it as its own children. Unlike the other moves, it always reloads
    ''' from stored data and always writes back.
    ''' </summary>
    Public Function MoveTaskOut(ByVal lProjectKey As Long, ByVal lMoveTaskKey As Long) As Boolean

        ErrorString = ""

        Dim sMoveTaskKey As String = ""
        Dim oMoveTask As TaskMgr
        Dim lOrigTaskLevel As Integer
        Dim iOrigTaskType As Integer
        Dim sMoveTaskOldParentTaskKey As String = ""
        Dim dMoveTaskOldDisplayOrder As Double

        Dim dNewDisplayOrder As Double

        Dim oMoveTaskOldParent As TaskMgr
        Dim sTargetTaskParentKey As String = ""

        sMoveTaskKey = lMoveTaskKey.ToString
        LoadViews(lProjectKey)
        LoadTasks(False)
        If mhTasks.Count = 0 Then Return False
        LoadChildren()

        oMoveTask = CType(mhTasks.Item(sMoveTaskKey), TaskMgr)
        If oMoveTask Is Nothing Then
            ErrorString = "The task to move could not be found"
            Return False
        End If
        ' A task at level 0 has no parent to move past, so it is rejected below.
        lOrigTaskLevel = oMoveTask.iTaskLevel
        iOrigTaskType = oMoveTask.iTaskType
        sMoveTaskOldParentTaskKey = oMoveTask.sParentKey
        dMoveTaskOldDisplayOrder = oMoveTask.dDisplayOrder

        'check if it can be moved
        If lOrigTaskLevel = 0 Then
            'this task cannot be pushed out
            ErrorString = "This task cannot be pushed out, it is already on the lowest level"
            Return False
        End If

        oMoveTaskOldParent = CType(mhTasks.Item(sMoveTaskOldParentTaskKey), TaskMgr)
        If oMoveTaskOldParent Is Nothing Then
            ErrorString = "The parent of this task could not be found"
            Return False
        End If

        ' Example: an old parent at order 2 gives 2.5, which places the task right after its
        ' former parent in the grandparent's level.
        dNewDisplayOrder = oMoveTaskOldParent.dDisplayOrder + 0.5

        'adjust the sorting down for all the children of the old parent task
        'right of the move task
        '1.  find the target task's parent task
        '2.  adjust down those children of the parent task after that
        '    of the task to move
        sTargetTaskParentKey = oMoveTaskOldParent.sParentKey
        ' Siblings of the old parent ordered after the new position are shifted by 1000, so 3 and
        ' 4 become 1003 and 1004. This keeps their relative order and keeps them clear of 2.5
        ' until renumbering. Without a grandparent, the top-level tasks are shifted instead.
        If Len(sTargetTaskParentKey) > 0 Then
            Dim oTargetTaskParent As TaskMgr
            oTargetTaskParent = CType(mhTasks.Item(sTargetTaskParentKey), TaskMgr)
            If oTargetTaskParent Is Nothing Then
                ErrorString = "The grand parent of this task could not be found"
                Return False
            End If

            Dim lChildCounter As Integer
            Dim sChildKey As String
            Dim oChildTask As TaskMgr

            'adjust the sort key according to all children
            'to the right of the target parent task
            For lChildCounter = 0 To oTargetTaskParent.alChildren.Count - 1
                sChildKey = CStr(oTargetTaskParent.alChildren(lChildCounter))
                oChildTask = CType(mhTasks.Item(sChildKey), TaskMgr)
                If Not oChildTask Is Nothing Then
                    If oChildTask.dDisplayOrder > dNewDisplayOrder Then
                        oChildTask.dDisplayOrder = oChildTask.dDisplayOrder + 1000
                    End If
                End If
            Next
        Else
            Dim eTasks As IDictionaryEnumerator
            Dim oTask As TaskMgr
            eTasks = mhTasks.GetEnumerator
            While eTasks.MoveNext
                oTask = CType(eTasks.Value, TaskMgr)
                If Len(oTask.sParentKey) = 0 Then
                    Dim sChildKey As String = oTask.sKey
                    Dim oChildTask As TaskMgr
                    oChildTask = CType(mhTasks.Item(sChildKey), TaskMgr)
                    If Not oChildTask Is Nothing Then
                        If oChildTask.dDisplayOrder > dNewDisplayOrder Then
                            oChildTask.dDisplayOrder = oChildTask.dDisplayOrder + 1000
                        End If
                    End If
                End If
            End While
        End If


        'push down the right children
        sMoveTaskOldParentTaskKey = oMoveTask.sParentKey
        Dim bNeedToFixParent As Boolean
        ' Children of the old parent ordered after the task's old order are re-parented to the
        ' moved task; with children at 1, 2 and 3 and the task at 2, the child at 3 moves under
        ' it.
        If Len(sMoveTaskOldParentTaskKey) > 0 Then
            oMoveTaskOldParent = CType(mhTasks.Item(sMoveTaskOldParentTaskKey), TaskMgr)
            If oMoveTaskOldParent Is Nothing Then
                ErrorString = "The parent task could not be found"
                Return False
            End If

            ' With no children loaded, the method returns success before the task itself is moved.
            If oMoveTaskOldParent.alChildren.Count = 0 Then
                Return True
            End If


            Dim lChildCounter As Integer
            Dim sChildKey As String
            Dim oChildTask As TaskMgr

            For lChildCounter = 0 To oMoveTaskOldParent.alChildren.Count - 1
                sChildKey = CStr(oMoveTaskOldParent.alChildren(lChildCounter))
                oChildTask = CType(mhTasks.Item(sChildKey), TaskMgr)
                If Not oChildTask Is Nothing Then
                    If oChildTask.dDisplayOrder > dMoveTaskOldDisplayOrder Then
                        oChildTask.sParentKey = sMoveTaskKey
                        bNeedToFixParent = True
                    End If
                End If
            Next
        Else
            Dim eTasks As IDictionaryEnumerator
            Dim oTask As TaskMgr
            eTasks = mhTasks.GetEnumerator
            While eTasks.MoveNext
                oTask = CType(eTasks.Value, TaskMgr)
                If Len(oTask.sParentKey) = 0 Then
                    Dim sChildKey As String = oTask.sKey
                    Dim oChildTask As TaskMgr
                    oChildTask = CType(mhTasks.Item(sChildKey), TaskMgr)
                    If Not oChildTask Is Nothing Then
                        If oChildTask.dDisplayOrder > dMoveTaskOldDisplayOrder Then
                            oChildTask.sParentKey = sMoveTaskKey
                            bNeedToFixParent = True
                        End If
                    End If
                End If
            End While
        End If


        ' The task takes the grandparent key, which is empty when the old parent was at the top
        ' level.
        oMoveTask.sParentKey = sTargetTaskParentKey
        oMoveTask.dDisplayOrder = dNewDisplayOrder

        ' alChildren still reflects the hierarchy loaded before the move, so a count of 1 means
        ' the moved task was the parent's only child and the parent now has none.
        If oMoveTaskOldParent.alChildren.Count = 1 Then
            'flag the old parent task as a milestone
            oMoveTaskOldParent.iTaskType = 2
            oMoveTaskOldParent.bParent = False
        End If

        ' A task that gained children here becomes a summary task.
        If bNeedToFixParent = True Then
            oMoveTask.iTaskType = 1
            oMoveTask.bParent = True
        End If

        LoadChildren()
        If oMoveTask.iScheduleTask = 1 Then
            UISetFlagUp(sMoveTaskKey, True, 1)
        End If

        If Not UISetTrackBudgetOK(sMoveTaskKey, oMoveTask.iTrackBudget) Then
            Return False
        End If
        UISetMoneyTasks()
        UISetBudgetTaskKeys()

        If Not CircDetectCircularPredecessorSafe(sMoveTaskKey) Then
            ErrorString = "This operation would create a circular predecessor relationship"
            Return False
        End If

        ' Renumbering removes the 0.5 and +1000 offsets; circular predecessors are then removed
        ' and the tasks written back without checking mbDBInterfaceRequired.
        UISetProjectOrder("", 0, 0)
        CircRemoveCircularPredecessors()
        SchedulingUpdateTasks(lProjectKey)

        Return True

    End Function

    ''' <summary>
    ''' Runs MoveTask with bFromTaskDetailPage set. A summary target receives the task at order
    ''' 1000; any other target gets the task placed after it and then nested under it by MoveTaskIn.
    ''' </summary>
    Public Function SetSummaryTask(ByVal lProjectKey As Long, ByVal lMoveTaskKey As Long, ByVal lTargetTaskKey As Long, ByVal iTrackBudget As Integer, ByVal iScheduleTask As Integer) As Boolean

        ErrorString = ""
        Return MoveTask(lProjectKey, lMoveTaskKey, lTargetTaskKey, iTrackBudget, iScheduleTask, True)

    End Function

    ''' <summary>
    ''' Changes a task's expense tracking and schedule flags. An empty task set counts as success
    ''' here, whereas the move methods return False for it. Tracking is validated before being
    ''' stored, then money flags and budget task keys are rebuilt for all tasks.
    ''' </summary>
    Public Function SetTrackBudget(ByVal lProjectKey As Long, ByVal lTaskKey As Long, ByVal iTrackBudget As Integer, ByVal iScheduleTask As Integer) As Boolean

        ErrorString = ""
        If mbDBInterfaceRequired Then
            LoadViews(lProjectKey)
            LoadTasks(False)
        End If
        If mhTasks.Count = 0 Then Return True
        LoadChildren()

        Dim oTask As TaskMgr
        oTask = CType(mhTasks.Item(lTaskKey.ToString), TaskMgr)
        If oTask Is Nothing Then
            ErrorString = "This task could not be found"
            Return False
        End If

        If Not UISetTrackBudgetOK(lTaskKey.ToString, iTrackBudget) Then
            Return False
        End If
        oTask.iTrackBudget = iTrackBudget
        UISetMoneyTasks()
        UISetBudgetTaskKeys()

        'Set the schedule task
        oTask.iScheduleTask = iScheduleTask
        ' A value of 1 is also set on every ancestor, while any other value changes only this
        ' task.
        If iScheduleTask = 1 Then
            UISetFlagUp(lTaskKey.ToString, True, 1)
        End If

        If mbDBInterfaceRequired Then
            SchedulingUpdateTasks(lProjectKey)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Follows the same flow as SetTrackBudget but changes only the schedule flag, with no expense
    ''' validation.
    ''' </summary>
    Public Function SetScheduleTask(ByVal lProjectKey As Long, ByVal lTaskKey As Long, ByVal iScheduleTask As Integer) As Boolean

        ErrorString = ""
        If mbDBInterfaceRequired Then
            LoadViews(lProjectKey)
            LoadTasks(False)
        End If
        If mhTasks.Count = 0 Then Return True
        LoadChildren()
        Dim oTask As TaskMgr
        oTask = CType(mhTasks.Item(lTaskKey.ToString), TaskMgr)
        If oTask Is Nothing Then
            ErrorString = "This task could not be found"
            Return False
        End If

        'Set the schedule task
        oTask.iScheduleTask = iScheduleTask
        If iScheduleTask = 1 Then
            UISetFlagUp(lTaskKey.ToString, True, 1)
        End If

        If mbDBInterfaceRequired Then
            SchedulingUpdateTasks(lProjectKey)
        End If

        Return True

    End Function


    ''' <summary>
    ''' Reloads the project, renumbers the whole outline and writes it back, regardless of
    ''' mbDBInterfaceRequired.
    ''' </summary>
    Public Sub SetTaskOrder(ByVal lProjectKey As Long)
        LoadViews(lProjectKey)
        LoadTasks(False)
        If mhTasks.Count = 0 Then Exit Sub
        LoadChildren()
        UISetProjectOrder("", 0, 0)
        SchedulingUpdateTasks(lProjectKey)

    End Sub

    ''' <summary>
    ''' Budget task keys are recomputed before renumbering, so the single SchedulingUpdateTasks call
    ''' writes back both.
    ''' </summary>
    Public Sub SetBudgetTaskKeys(ByVal lProjectKey As Long)

        LoadViews(lProjectKey)
        LoadTasks(False)
        If mhTasks.Count = 0 Then Exit Sub
        LoadChildren()
        UISetBudgetTaskKeys()
        UISetProjectOrder("", 0, 0)
        SchedulingUpdateTasks(lProjectKey)

    End Sub


    ''' <summary>
    ''' Returns True when ErrorString is still empty after the checks, so callers must clear
    ''' ErrorString beforehand or a stale message makes the check fail. Turning tracking on (1)
    ''' fails if any ancestor or descendant already tracks; when both do, the subtask message is the
    ''' one left.
    ''' </summary>
    Protected Function UISetTrackBudgetOK(ByVal sTaskKey As String, ByVal iTrackBudget As Integer) As Boolean

        Dim lTaskKey As Long = CLng(sTaskKey)

        If iTrackBudget = 1 Then
            If UIFindTrackBudgetInParents(sTaskKey) Then
                ErrorString = "There is already a parent task which tracks expenses"
            End If
            If UIFindTrackBudgetInChildren(sTaskKey) Then
                ErrorString = "There is already a subtask which tracks expenses"
            End If
        Else
            'flag is being unset, make sure that it's okay
            d.RemoveParameters()
            d.AddParameter("@TaskKey", SqlDbType.Int, 16, u.DBValue(lTaskKey), 0, 0)
            d.ExecNonQuery("sptTaskCheckResetTrackBudget")
            If d.ReturnValue < 0 Then
                Select Case d.ReturnValue
                    Case (-1) : ErrorString = "This task id already exists on this project"
                    Case (-2) : ErrorString = "You must track budgets on this task because time entries have already been tied to this task"
                    Case (-3) : ErrorString = "You must track budgets on this task because expense reports have already been tied to this task"
                    Case (-4) : ErrorString = "You must track budgets on this task because misc cost entries have already been tied to this task"
                    Case (-5) : ErrorString = "You must track budgets on this task because vendor invoices have already been tied to this task"
                    Case (-6) : ErrorString = "You must track budgets on this task because purchase orders have already been tied to this task"
                    Case (-7) : ErrorString = "You must track budgets on this task because quotes have already been tied to this task"
                    Case (-8) : ErrorString = "You must track budgets on this task because change orders have already been tied to this task"
                    Case (-9) : ErrorString = "You must track budgets on this task because estimates/COs have already been tied to this task"
                End Select
            Else
                ' When the stored procedure check passes, turning tracking off still fails if the
                ' task sits between a tracking ancestor and a tracking descendant.
                If UIFindTrackBudgetInParents(sTaskKey) Then
                    If UIFindTrackBudgetInChildren(sTaskKey) Then
                        ErrorString = "There is a parent task and a subtask which track expenses"
                    End If
                End If
            End If
        End If

        If Len(ErrorString) > 0 Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Walks the parent chain recursively and returns True at the first ancestor with iTrackBudget
    ''' 1. The task itself is not checked, and an unknown task or empty parent key ends the walk
    ''' with False.
    ''' </summary>
    Protected Function UIFindTrackBudgetInParents(ByVal sTaskKey As String) As Boolean

        'Make sure that no parents track budget
        Dim oTask As TaskMgr
        Dim sParentTaskKey As String

        oTask = mhTasks.Item(sTaskKey)
        If oTask Is Nothing Then
            Return False
        End If
        sParentTaskKey = oTask.sParentKey
        If Len(sParentTaskKey) = 0 Then Return False
        oTask = mhTasks.Item(sParentTaskKey)
        If oTask Is Nothing Then
            Return False
        End If
        If oTask.iTrackBudget = 1 Then
            Return True
        End If

        If UIFindTrackBudgetInParents(sParentTaskKey) Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Depth-first search of all descendants for iTrackBudget 1, excluding the task itself; it
    ''' returns False for an unknown key or a task with no children.
    ''' </summary>
    Protected Function UIFindTrackBudgetInChildren(ByVal sTaskKey As String) As Boolean

        'Make sure that no children track budget
        Dim oTask As TaskMgr
        Dim lChildCounter As Long
        Dim sChildTaskKey As String
        Dim oChildTask As TaskMgr

        oTask = (mhTasks.Item(sTaskKey))
        If oTask Is Nothing Then
            Return False
        End If

        For lChildCounter = 0 To oTask.alChildren.Count - 1
            sChildTaskKey = CStr(oTask.alChildren(lChildCounter))
            oChildTask = mhTasks.Item(sChildTaskKey)
            If oChildTask.iTrackBudget = 1 Then Return True

            'recursive call
            If UIFindTrackBudgetInChildren(sChildTaskKey) Then Return True
        Next lChildCounter

        Return False

    End Function

    ''' <summary>
    ''' Rebuilds iMoneyTask for every task: all flags are cleared first, then each tracking task and
    ''' all of its ancestors are set to 1. Clearing is a separate pass; otherwise a task enumerated
    ''' later could reset a flag already set by an earlier ancestor walk.
    ''' </summary>
    Protected Sub UISetMoneyTasks()

        If mhTasks.Count = 0 Then Exit Sub
        Dim eTasks As IDictionaryEnumerator
        Dim oTask As TaskMgr
        eTasks = mhTasks.GetEnumerator
        While eTasks.MoveNext
            oTask = CType(eTasks.Value, TaskMgr)
            oTask.iMoneyTask = 0
        End While

        eTasks = mhTasks.GetEnumerator
        While eTasks.MoveNext
            oTask = CType(eTasks.Value, TaskMgr)
            If oTask.iTrackBudget = 1 Then
                oTask.iMoneyTask = 1
                UISetFlagUp(oTask.sParentKey, False, 1)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Sets the schedule flag (when bIsSchedule is True) or the money flag to iValue on the task,
    ''' then on each ancestor by recursion; an empty key or unknown task stops the walk.
    ''' </summary>
    Protected Sub UISetFlagUp(ByVal sTaskKey As String, ByVal bIsSchedule As Boolean, ByVal iValue As Integer)

        If Len(sTaskKey) = 0 Then Exit Sub

        Dim oTask As TaskMgr
        oTask = mhTasks.Item(sTaskKey)
        If oTask Is Nothing Then Exit Sub

        If bIsSchedule Then
            oTask.iScheduleTask = iValue
        Else
            oTask.iMoneyTask = iValue
        End If

        UISetFlagUp(oTask.sParentKey, bIsSchedule, iValue)

    End Sub

    ''' <summary>
    ''' Rebuilds sBudgetTaskKey: it is cleared everywhere, then each tracking task stamps its own
    ''' key on itself and on all its descendants, so the key names the tracking task at or above
    ''' each task.
    ''' </summary>
    Protected Sub UISetBudgetTaskKeys()

        If mhTasks.Count = 0 Then Exit Sub
        Dim eTasks As IDictionaryEnumerator
        Dim oTask As TaskMgr
        eTasks = mhTasks.GetEnumerator
        While eTasks.MoveNext
            oTask = CType(eTasks.Value, TaskMgr)
            oTask.sBudgetTaskKey = ""
        End While

        eTasks = mhTasks.GetEnumerator
        While eTasks.MoveNext
            oTask = CType(eTasks.Value, TaskMgr)
            If oTask.iTrackBudget = 1 Then
                oTask.sBudgetTaskKey = oTask.sKey
                UISetBudgetTaskKeyDown(oTask.sKey, oTask.sKey)
            End If
        End While

    End Sub

    ''' <summary>
    ''' Descends only through tasks flagged bParent that have loaded children; each child receives
    ''' the key and passes it further down.
    ''' </summary>
    Protected Sub UISetBudgetTaskKeyDown(ByVal sTaskKey As String, ByVal sBudgetTaskKey As String)

        If Len(sTaskKey) = 0 Then Exit Sub

        Dim oTask As TaskMgr
        oTask = mhTasks.Item(sTaskKey)
        If oTask Is Nothing Then Exit Sub

        If Not oTask.bParent Then Exit Sub

        If oTask.alChildren.Count = 0 Then Exit Sub

        Dim lChildCounter As Long
        Dim sChildKey As String
        Dim oChildTask As TaskMgr

        For lChildCounter = 0 To oTask.alChildren.Count - 1
            sChildKey = CStr(oTask.alChildren(lChildCounter))
            oChildTask = mhTasks.Item(sChildKey)
            oChildTask.sBudgetTaskKey = sBudgetTaskKey
            UISetBudgetTaskKeyDown(sChildKey, sBudgetTaskKey)
        Next

    End Sub

    ''' <summary>
    ''' Numbers one level of the outline, recurses into each task and returns the last project order
    ''' used. Display order restarts at 1 within each level, project order keeps counting
    ''' depth-first across the whole tree, and level grows by one per step down. Example: if sorting
    ''' puts top tasks A (children A1, A2) before B, display/project/level become A=1/1/0, A1=1/2/1,
    ''' A2=2/3/1, B=2/4/0.
    ''' </summary>
    Protected Function UISetProjectOrder(ByVal sParentTaskKey As String, ByVal iProjectOrder As Integer, ByVal iTaskLevel As Integer) As Integer

        'iProjectOrder is an index of the task count starting with
        'the top level of every subtask level

        Dim oTask As TaskMgr
        Dim oTask2 As TaskMgr
        Dim lCounter As Integer
        Dim sTaskKey As String
        Dim iDisplayOrder As Integer
        Dim alTasksForThisLevel As New ArrayList
        Dim oTCC As New TaskCompareClass

        If Len(sParentTaskKey) = 0 Then
            Dim eTasks As IDictionaryEnumerator
            eTasks = mhTasks.GetEnumerator
            While eTasks.MoveNext
                oTask = CType(eTasks.Value, TaskMgr)
                If Len(oTask.sParentKey) = 0 Then
                    sTaskKey = oTask.sKey
                    oTask2 = CType(mhTasks.Item(sTaskKey), TaskMgr)
                    alTasksForThisLevel.Add(oTask2)
                End If
            End While
        Else
            oTask = CType(mhTasks.Item(sParentTaskKey), TaskMgr)
            If oTask Is Nothing Then Return iProjectOrder
            ' Visiting a task also sets its type, 2 with no children and 1 with children, so types
            ' follow the current hierarchy.
            If oTask.alChildren.Count = 0 Then
                oTask.iTaskType = 2
                Return iProjectOrder
            End If

            oTask.iTaskType = 1

            For lCounter = 0 To oTask.alChildren.Count - 1
                sTaskKey = CStr(oTask.alChildren(lCounter))
                oTask2 = CType(mhTasks.Item(sTaskKey), TaskMgr)
                alTasksForThisLevel.Add(oTask2)
            Next
        End If

        ' The TaskCompareClass sort decides the order in which this level is numbered; the old
        ' display orders are overwritten afterwards.
        alTasksForThisLevel.Sort(oTCC)

        iDisplayOrder = 0
        For lCounter = 0 To alTasksForThisLevel.Count - 1
            sTaskKey = alTasksForThisLevel(lCounter).sKey
            oTask2 = CType(mhTasks.Item(sTaskKey), TaskMgr)
            ' A recurring instance (recurringParentKey above 0 and different from its own key)
            ' copies level, display order and project order from its recurring parent and uses up
            ' no number, so it shares the parent's position.
            If oTask2.recurringParentKey > 0 And oTask2.lTaskKey <> oTask2.recurringParentKey Then
                Dim oRecurringParent As TaskMgr
                oRecurringParent = mhTasks.Item(CStr(oTask2.recurringParentKey))
                oTask2.iTaskLevel = oRecurringParent.iTaskLevel
                oTask2.dDisplayOrder = oRecurringParent.dDisplayOrder
                oTask2.iProjectOrder = oRecurringParent.iProjectOrder
            Else
                iDisplayOrder += 1
                iProjectOrder += 1
                sTaskKey = alTasksForThisLevel(lCounter).sKey
                oTask2 = CType(mhTasks.Item(sTaskKey), TaskMgr)
                oTask2.iTaskLevel = iTaskLevel
                oTask2.dDisplayOrder = iDisplayOrder
                oTask2.iProjectOrder = iProjectOrder
            End If
            ' Children are numbered immediately after their parent, continuing the running project
            ' order.
            iProjectOrder = UISetProjectOrder(sTaskKey, iProjectOrder, iTaskLevel + 1)
        Next

        Return iProjectOrder

    End Function


    ''' <summary>
    ''' Loads everything scheduling needs, in order: the stored views, then tasks, then child lists,
    ''' then predecessors for the given schedule direction.
    ''' </summary>
    Protected Sub LoadTasksComplete(ByVal lProjectKey As Long, ByVal iScheduleDirection As Integer)

        LoadViews(lProjectKey)
        LoadTasks(True)
        LoadChildren()
        LoadPredecessors(iScheduleDirection)

    End Sub

    ''' <summary>
    ''' Fills three data views for the project (tasks, the project's predecessor list and
    ''' cross-project predecessors), clearing the parameters before each query so none carries over.
    ''' </summary>
    Protected Sub LoadViews(ByVal lProjectKey As Long)

        'get the tasks
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
        mdvTasks = d.ExecuteDataView("spScheduleGetTasks")

        'get the predecessors
        d.RemoveParameters()
        d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
        mdvPreds = d.ExecuteDataView("sptTaskGetProjectPredecessorList")

        d.RemoveParameters()
        d.AddParameter("@ProjectKey", lProjectKey, 0, 0)
        mdvCrossProjectPreds = d.ExecuteDataView("sptTaskPredecessorGetCrossProject")

    End Sub

End Class
End Namespace

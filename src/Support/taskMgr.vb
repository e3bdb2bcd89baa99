Namespace Support
''' <summary>
''' Holds one task's scheduling, status and budget fields along with its predecessor lists; the
''' lists are plain ArrayLists, so each item is late-bound when it is read back.
''' </summary>
Public Class TaskMgr
    Public sKey As String = ""
    Public bParent As Boolean = False
    Public sParentKey As String = ""
    ''' <summary>
    ''' Direct predecessors, filled by AddPredecessor when bEffective is False; one entry per
    ''' sPredKey.
    ''' </summary>
    Public alPreds As New ArrayList
    ''' <summary>
    ''' Effective predecessors, filled by AddPredecessor when bEffective is True; these entries also
    ''' carry crossProjectPercComp.
    ''' </summary>
    Public alEffPreds As New ArrayList
    Public alChildren As New ArrayList
    ''' <summary>
    ''' Filled only by addCrossProjectPredecessor, which never merges repeated keys.
    ''' </summary>
    Public alCrossProjectPreds As New ArrayList
    Public bScheduled As Boolean = False
    Public iScheduleOrder As Integer = 0
    Public lTaskKey As Long = 0
    Public sTaskName As String = ""
    Public sTaskID As String = ""
    Public iTaskType As Integer = 2
    Public iTaskConstraint As Integer = 0
    Public iConstraintDayOfTheWeek As Integer = 0
    Public lDuration As Long = 1
    Public sConstraintDate As String = ""
    Public sMaxDate As String = ""
    Public sActStart As String = ""
    Public sActComplete As String = ""
    Public sPlanStart As String = ""
    Public sPlanComplete As String = ""
    Public bMustFinishOnPredComplete As Boolean
    Public bWorkAnyDay As Boolean = False
    Public bExcludeFromStatus As Boolean = False
    Public iPercComp As Integer = 0
    Public bPercCompSeparate As Boolean
    Public bPredecessorsComplete As Boolean
    Public bHasAssignmentPercComp As Boolean = False
    Public dAssignmentPercComp As Double = 0.0
    Public sEventStart As String = ""
    Public sEventEnd As String = ""
    Public iTaskStatus As Integer = 1
    Public sScheduleNote As String = ""
    Public iScheduleTask As Integer = 1
    Public iMoneyTask As Integer = 1
    Public iTrackBudget As Integer = 0
    Public iProjectOrder As Integer = 0
    Public dDisplayOrder As Double = 0.0
    Public iTaskLevel As Integer = 0
    Public sBudgetTaskKey As String = ""
    Public recurringFreq As Integer = 0
    Public recurringParentKey As Long = 0
    Public Class Predecessor
        Public sPredKey As String = ""
        Public lLag As Long
        Public lInWeeks As Long
        ''' <summary>
        ''' A value of -1 means no percent complete was given; AddPredecessor copies a caller value
        ''' onto a new entry only when it is 0 or more.
        ''' </summary>
        Public crossProjectPercComp As Long = -1
    End Class
    Public Class CrossProjectPredecessor
        Inherits Predecessor
        ''' <summary>
        ''' Unlike the base class, this carries the other project's planned dates and duration as
        ''' given by the caller.
        ''' </summary>
        Public planStart As Date
        Public planComplete As Date
        Public planDuration As Long
    End Class
    ''' <summary>
    ''' Appends every call, even for a key already in the list; lInWeeks stays 0 and
    ''' crossProjectPercComp stays -1.
    ''' </summary>
    Public Sub addCrossProjectPredecessor(ByVal predKey As String, ByVal lag As Long, ByVal planStart As Date, ByVal planComplete As Date, ByVal planDuration As Long)
        Dim pred As New CrossProjectPredecessor
        With pred
            .sPredKey = predKey
            .lLag = lag
            .planStart = planStart
            .planComplete = planComplete
            .planDuration = planDuration
        End With
        alCrossProjectPreds.Add(pred)
    End Sub
    ''' <summary>
    ''' Routes to alEffPreds or alPreds by bEffective, then either appends a new entry or updates
    ''' the existing entry with the same sPredKey, so each list keeps one entry per key.
    ''' </summary>
    Public Sub AddPredecessor(ByVal sNewPredKey As String, ByVal lNewLag As Long, ByVal lNewInWeeks As Long, Optional ByVal bEffective As Boolean = False, Optional ByVal crossProjectPercComp As Long = -1)
        Dim lIndex As Long
        Dim bFound As Boolean
        Dim predLag As Long, predInWeeks As Long, existingCrossProjectPercComp As Long
        Dim pred As New Predecessor
        pred.sPredKey = sNewPredKey
        pred.lLag = lNewLag
        pred.lInWeeks = lNewInWeeks

        If bEffective Then
            If crossProjectPercComp >= 0 Then pred.crossProjectPercComp = crossProjectPercComp
            If alEffPreds.Count = 0 Then
                alEffPreds.Add(pred)
            Else
                ' Exit For leaves lIndex on the matching entry; without a match lIndex ends at
                ' Count but is not used.
                For lIndex = 0 To alEffPreds.Count - 1
                    If alEffPreds.Item(lIndex).sPredKey = sNewPredKey Then
                        bFound = True
                        Exit For
                    End If
                Next lIndex
                If bFound Then
                    predLag = alEffPreds.Item(lIndex).lLag
                    predInWeeks = alEffPreds.Item(lIndex).lInWeeks
                    existingCrossProjectPercComp = alEffPreds.Item(lIndex).crossProjectPercComp
                    ' Lag only grows: with a stored lag of 2, a new lag of 1 changes nothing
                    ' unless lInWeeks or the percent differs, while a lag of 3 replaces it. A raw
                    ' -1 here counts as different from a stored 50 and overwrites it.
                    If lNewLag > predLag Or predInWeeks <> lNewInWeeks Or existingCrossProjectPercComp <> crossProjectPercComp Then
                        alEffPreds(lIndex).lLag = lNewLag
                        alEffPreds(lIndex).lInWeeks = lNewInWeeks
                        alEffPreds(lIndex).crossProjectPercComp = crossProjectPercComp
                    End If
                Else
                    alEffPreds.Add(pred)
                End If
            End If
        Else
            If alPreds.Count = 0 Then
                alPreds.Add(pred)
            Else
                For lIndex = 0 To alPreds.Count - 1
                    If alPreds.Item(lIndex).sPredKey = sNewPredKey Then
                        bFound = True
                        Exit For
                    End If
                Next lIndex

                If bFound Then
                    predLag = alPreds.Item(lIndex).lLag
                    predInWeeks = alPreds.Item(lIndex).lInWeeks

                    ' The same rule without the percent: with a stored lag 5 and weeks 0, a call
                    ' with lag 4 and weeks 0 leaves the entry as it is.
                    If lNewLag > predLag Or predInWeeks <> lNewInWeeks Then
                        alPreds(lIndex).lLag = lNewLag
                        alPreds(lIndex).lInWeeks = lNewInWeeks
                    End If
                Else
                    alPreds.Add(pred)
                End If
            End If
        End If

    End Sub
End Class

''' <summary>
''' Orders TaskMgr items by dDisplayOrder, ties by lTaskKey, for UISetProjectOrder's renumbering
''' of a sibling group.
''' </summary>
Public Class TaskCompareClass
    Implements IComparer

    ''' <summary>
    ''' Throws an InvalidCastException if either argument is not a TaskMgr. Ties on display order
    ''' fall back to the key, so two tasks at 1.5 with keys 7 and 3 sort as key 3 first.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim oX As TaskMgr = CType(x, TaskMgr), oY As TaskMgr = CType(y, TaskMgr)
        If oX.dDisplayOrder <> oY.dDisplayOrder Then Return oX.dDisplayOrder.CompareTo(oY.dDisplayOrder)
        Return oX.lTaskKey.CompareTo(oY.lTaskKey)
    End Function
End Class
End Namespace

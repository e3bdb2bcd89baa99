Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.IO
Imports System.Threading

Namespace Support
Partial Public Class ScheduleMgr

  Protected moDayMgr As DayMgr
    Protected miScheduleOrder As Integer


    Protected companyAutoScheduleProjects As Boolean
    Protected companyActualDateUpdatesPlan As Boolean
    Protected companyAutoScheduleTaskEndDate As Boolean

    Protected mbAutoScheduleProjects As Boolean
    Protected mbActualDateUpdatesPlan As Boolean
    Protected mbAutoScheduleTaskEndDate As Boolean

    Protected bribeliaSummaryActualDatesCustomization As Boolean
    Public galbetroPercCompCustomization As Boolean
    Public fusionPastBucket As Boolean
    Public logActualDateUpdate As Boolean

    Public mlCompanyKey As Long          'Company whose tasks we are scheduling
    Public mlProjectKey As Long          'Project whose tasks are to be scheduled
    Protected msProjectStartDate As String 'Var to hold the starting date for the project 
    Protected msProjectCompleteDate As String 'Var to hold the finish date for the project 
    Protected TMSettings As Config

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths


    Protected tzs As Hashtable

  Protected Const kDEBUG As Integer = 0

    Protected Const kGREEN As Integer = 1
  Protected Const kYELLOW As Integer = 2
		Protected Const kRED As Integer = 3

    'Constants
    Protected Const kFROM_PROJECT_START = 1 'Used to indicate if a task is being scheduled from the project start point
    Protected Const kFROM_PROJECT_END = 2   'Used to indicate if a task is being scheduled from the project end point
    Protected Const kSUMMARY_TASK = 1       'Used to indicate a summary task mode is being changed
    Protected Const kTRACKING_TASK = 2      'Used to indicate a non-summary task mode is being changed

    'Constraint type
    Protected Const kDEFAULTCONSTRAINT As Integer = 0 'Default constraint type

    'Project dataviews
  Protected mdvPreds As DataView          'Holds the task predecessor information for the project
    Protected mdvTasks As DataView          'Holds the tasks for the project
    Protected mdvCrossProjectPreds As DataView  'Holds the cross-project predecessors for the project

    Public CircTaskKey As Long          'To hold the key of the task where the circular predecessor was found
    Protected mhTasksToMove As Hashtable        'Tasks that are being moved (and thus need not be checked as preds)


    Dim scheduleProcessKey As Guid
    Public startTime As DateTime
    Public lastProjectKey As Long
    Public lastBucketKey As Long
    Dim timeoutTime As DateTime

    ''' <summary>
    ''' Always writes to the debug output. The file is appended only when AllLogging.txt exists in
    ''' the application folder, ForceWrite is set, or logging is active in TMSettings. Any exception
    ''' is swallowed so logging never fails the caller.
    ''' </summary>
    Public Sub LogMessage(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False)

      System.Diagnostics.Debug.WriteLine(ms)

      Try

			  If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or TMSettings.loggingActive Then
          ' Within this method the local f hides the Functions field f.
          Dim f As StreamWriter = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesRescheduleTasks.txt", True)
				f.WriteLine(ms)
          f.Close()
          f = Nothing
			  End If
      Catch ex As Exception

      End Try

    End Sub

    ''' <summary>
    ''' Appends the project key and every loaded task (key, ID, parent, plan dates, duration,
    ''' constraint and predecessor keys) to sFileName, to look into a failed reschedule. Any exception
    ''' is swallowed, as in LogMessage.
    ''' </summary>
    Public Sub DebugLogTasks(ByVal sFileName As String)
      Try
        Dim f As StreamWriter = New StreamWriter(sFileName, True)
        f.WriteLine(Now.ToString & " ProjectKey=" & mlProjectKey & " Tasks=" & mhTasks.Count)
        For Each oTask As TaskMgr In mhTasks.Values
          Dim sPreds As String = ""
          For Each oPred As TaskMgr.Predecessor In oTask.alPreds
            sPreds &= oPred.sPredKey & " "
          Next
          f.WriteLine("  " & oTask.sKey & " ID=" & oTask.sTaskID & " Parent=" & oTask.sParentKey & " Start=" & oTask.sPlanStart & " Complete=" & oTask.sPlanComplete & " Duration=" & oTask.lDuration & " Constraint=" & oTask.iTaskConstraint & " " & oTask.sConstraintDate & " Preds=" & sPreds.Trim)
        Next
        f.Close()
      Catch ex As Exception

      End Try
    End Sub

    ''' <summary>
    ''' Returns True when making lPredecessorKey a predecessor of lTaskKey would close a loop,
    ''' including loops that only appear once parents' links are passed to their children. A task
    ''' linked to itself counts as circular. When mbDBInterfaceRequired is False, the views and
    ''' tasks already loaded are used as they are.
    ''' </summary>
    Public Function CheckCircularPredecessor(ByVal lProjectKey As Long, ByVal lTaskKey As Long, ByVal lPredecessorKey As Long) As Boolean

    Dim drv As DataRowView
    Dim sPredecessorKey As String
    Dim sTaskKey As String
    Dim sPredecessorWork As String
    Dim sTaskKeyWork As String
    Dim sPredPairToCheck As String
    Dim sPredecessorKeyWork As String
		Dim sTaskKeyDescWork As String

		If lTaskKey = lPredecessorKey Then Return True

			sPredecessorKey = lPredecessorKey.ToString
		sTaskKey = lTaskKey.ToString
    sPredecessorWork = ""
    sTaskKeyWork = ""

		If mbDBInterfaceRequired Then LoadViews(lProjectKey) : LoadTasks(False)

			'If there are no tasks then there is no circular predecessor
			If mhTasks.Count = 0 Then Return False

			'First we will load CHILDREN for the project and then set the CHILD PRED BY TASKS and load that dataview
			'as children and predecessors must be synchronized when using this methodology
			LoadChildren()

    msPredPairs = ""
    For Each drv In mdvPreds
      sPredecessorWork = u.OverrideNull(drv("PredecessorKey"), "")
      sTaskKeyWork = u.OverrideNull(drv("TaskKey"), "")
      CircAddPredPair(sPredecessorWork, sTaskKeyWork)
    Next

    ' "*task|pred*" already present means the task precedes its proposed predecessor, a two-task
    ' loop that needs no further search. This test must run before the proposed pair is added.
    If Len(msPredPairs) > 0 Then
      sPredPairToCheck = CircBuildPredPair(sTaskKey, sPredecessorKey)
      If InStr(msPredPairs, sPredPairToCheck) > 0 Then
        Return True
      End If
    End If

    ' The proposed link is added before expansion so it is pushed down to children and searched
    ' like an existing link.
    CircAddPredPair(sPredecessorKey, sTaskKey)

    ' A conflict between a parent's links and its own children is treated as circular.
    If Not CircExpandPredecessors() Then
      Return True
    Else
      Return CircDetectCircularPredecessors(lTaskKey, lPredecessorKey)
    End If

  End Function

  ''' <summary>
  ''' Lists the tasks that become ready once lTaskKey is complete: successors that are tracking
  ''' tasks, not complete, and have all predecessors complete. Returns Nothing when the task is
  ''' unknown or below 100 percent, when expansion finds a conflict, or when no successor qualifies,
  ''' never an empty view. Unlike CheckCircularPredecessor, it always reloads the views.
  ''' </summary>
  Public Function GetNotificationDV(ByVal lProjectKey As Long, ByVal lTaskKey As Long) As DataView

    Dim dv As DataView
    Dim dt As Object
    Dim dr As DataRow
    Dim sPairs() As String
    Dim sUnitString As String
    Dim lLoop As Long
    Dim sPredecessorKey As String
    Dim sTaskKey As String
    Dim drv As DataRowView
    Dim ttm As TaskMgr

    dt = New DataTable

    'Obtain the latest working project views for the specified project
    LoadViews(lProjectKey)

    LoadTasks(False)
    If mhTasks.Count = 0 Then Return Nothing

    ' Can only get predecessor of completed tasks
    If Not SchedulingIsValidTask(lTaskKey.ToString) Then Return Nothing

    ttm = mhTasks(lTaskKey.ToString)
    ' Task must be completed 100% to have this notification
    If ttm.iPercComp <> 100 Then Return Nothing

    LoadChildren()

    'Check for circular relationship
    'Go through the whole list of predecessors and start pairing up the predecessor/successor
    'Also check for parent successors
    msPredPairs = ""
    For Each drv In mdvPreds
      sPredecessorKey = u.OverrideNull(drv("PredecessorKey"), "")
      sTaskKey = u.OverrideNull(drv("TaskKey"), "")
      CircAddPredPair(sPredecessorKey, sTaskKey)
    Next

    'For checking circular predecessors we will expand the predecessors and successors by adding the parent's 
    'predecessors to the children's predecessor lists and the parent's successors to the childrens
    'successor lists
    If Not CircExpandPredecessors() Then
      Return Nothing
    End If

    'Now find all tasks which have these tasks as predecessors
    'Create a schema for predecessors
    dt.Columns.Add("TaskKey", Type.GetType("System.Int64"))

    ' Expanded pairs also cover the children of a successor that is a parent, and the successors
    ' of this task's parents.
    If Len(msPredPairs) > 0 Then
      sPairs = Split(msPredPairs, "#") 'Note the same taskKey appears more than once
      For lLoop = 0 To sPairs.Length - 1
        sUnitString = sPairs(lLoop)
        sPredecessorKey = CircGetPred(sUnitString)
        sTaskKey = CircGetSucc(sUnitString)

        If sPredecessorKey = lTaskKey.ToString Then
          If SchedulingIsValidTask(sTaskKey) Then
            ttm = mhTasks(sTaskKey)
            ' Ensure predecessors are complete, task is tracking and not completed
            If ttm.bPredecessorsComplete And ttm.iTaskType = 2 And ttm.iPercComp < 100 Then
              dr = dt.NewRow
              dr.Item("TaskKey") = sTaskKey
              dt.Rows.Add(dr)
            End If
          End If
        End If
      Next
    End If

    dv = dt.DefaultView
    If dv.Count > 0 Then
      Return dv
    Else
      Return Nothing
    End If

  End Function

	''' <summary>
	''' msPredPairs is a "#"-separated list of unique pairs, e.g. "*1|2*#*2|3*". "#" is placed only
	''' between pairs, so Split gives exactly one element per pair and never an empty one.
	''' </summary>
	Protected Sub CircAddPredPair(ByVal sPred As String, ByVal sSucc As String)

    Dim sPairToAdd As String

    sPairToAdd = CircBuildPredPair(sPred, sSucc)

		If InStr(msPredPairs, sPairToAdd) > 0 Then 'Don't add the pred pair if it has already been added
			'Not an error
		Else
       
			If Len(msPredPairs) = 0 Then
          
				msPredPairs = sPairToAdd
			Else
          
				msPredPairs = msPredPairs & "#" & sPairToAdd
			End If
		End If
		
	End Sub

	''' <summary>
	''' The asterisks bound each pair so InStr cannot match inside a longer key: "*2|5*" is not
	''' found in "*12|5*". Keys must not contain "*", "|" or "#", because those characters split the
	''' pair list and the pair apart.
	''' </summary>
	Protected Function CircBuildPredPair(ByVal sPred As String, ByVal sSucc As String) As String

		Dim sPair As String

		'Builds the pair sPred|sSucc surrounded by "*"
		'This is used to distinguish non-unique keys from one another
		sPair = "*" & sPred & "|" & sSucc & "*"
		Return sPair
	End Function

  ''' <summary>
  ''' The pair must contain "|", otherwise CircGetSucc has no second element to return.
  ''' </summary>
  Protected Function CircGetPred(ByVal sPredPair As String) As String

    Dim sPairWork As String
    Dim saItems() As String

    'Strips all aserisks and then, extracts the predecessor
    sPairWork = u.Replace(sPredPair, "*", "")
    saItems = Split(sPairWork, "|")
    Return saItems(0)
  End Function

  Protected Function CircGetSucc(ByVal sPredPair As String) As String

    Dim sPairWork As String
    Dim saItems() As String

    'Strips all aserisks and then, extracts the successor
    sPairWork = u.Replace(sPredPair, "*", "")
    saItems = Split(sPairWork, "|")
    Return saItems(1)

  End Function

  ''' <summary>
  ''' Copies each parent's links onto all its descendants: predecessors in the first pass,
  ''' successors in the second. Each pass works on a snapshot taken before it, so pairs added during
  ''' a pass are not expanded again in that pass. The successor pass does see pairs added by the
  ''' predecessor pass. Returns False at the first conflict, leaving the list partly expanded. An
  ''' empty list returns True.
  ''' </summary>
  Protected Function CircExpandPredecessors() As Boolean


    'Keeps inserting the parent's predecessors to the children's pred list
    'and looping until there are no more cases where Child CA Parent and Parent CA PredAndSucc
    Dim sParent As String
    Dim sChild As String
    Dim sPairs() As String
    Dim sPairWork As String
    Dim sUnitString As String
    Dim lLoop As Integer
    'Debug use
    Dim sWork As String


    sWork = ""

    'Go through the predecessor list and expand it for the children inheriting parent's predecessors
		'and successors, remember, we are doing this until all the traces of parents are gone!


		If Len(msPredPairs) = 0 Then Return True

		'Loads each parent and child into independent string variables indicating that
		'all of each's predecessors and successors are to be read.
		'If the parent has no predecessor then there are no children successors to check either

		sPairWork = msPredPairs
		sPairs = Split(sPairWork, "#")

    For lLoop = 0 To sPairs.Length - 1

      'We will loop through the predecessor list from the top, so we will be starting with a task and at least one predecessor
      'for that task.  So first we are loading the current predecessor and successor to the sParent and sChild and will begin
      'pulling back to the previous previous predecesssor to sChild and see if any of those predecessor would be a candidate
      'for fan-out (C is successor of P, P is successor of E, E is predecessor of C,
      'candidate = E).  If they are then it will add them to the list of predecessors for C.
      sUnitString = sPairs(lLoop)
      sParent = CircGetPred(sUnitString)
      sChild = CircGetSucc(sUnitString)

      If Not CircPushPredecessorsDown(sParent, sChild) Then
        Return False
      End If

    Next

    sPairWork = msPredPairs
    sPairs = Split(sPairWork, "#")

    For lLoop = 0 To sPairs.Length - 1

      'We will loop through the predecessor list from the top, so we will be starting with a task and at least one successor
      'for that succcessor.  So first we are loading the current predecessor and successor to the sParent and sChild and will begin
      'pulling back to the previous previous successor to sChild and see if any of those successors would be a candidate
      'for fan-out (C is successor of P, P is successor of E, E is succcessor of P,
      'candidate = E).
      sUnitString = sPairs(lLoop)
      sParent = CircGetPred(sUnitString)
      sChild = CircGetSucc(sUnitString)

      If Not CircPushSuccessorsDown(sParent, sChild) Then
        Return False
      End If

    Next


    Return True

  End Function

  ''' <summary>
  ''' For the link pred to succ, if succ is a parent, its descendants inherit pred. A successor key
  ''' missing from mhTasks is skipped.
  ''' </summary>
  Protected Function CircPushPredecessorsDown(ByVal sPredecessorKey As String, ByVal sSuccessorKey As String) As Boolean

    Dim tmParent As TaskMgr

    'Start the ball rolling with getting the task manager for the task to inherit
    tmParent = mhTasks(sSuccessorKey)
    If tmParent IsNot Nothing Then If Not CircPushPredecessorDown(tmParent, sPredecessorKey) Then Return False

    Return True

  End Function

  ''' <summary>
  ''' Example: with "*E|P*" and P having children C1 and C2, this adds "*E|C1*" and "*E|C2*", then
  ''' repeats for their children. It fails when E is one of the children, or when a child already
  ''' precedes E.
  ''' </summary>
  Protected Function CircPushPredecessorDown(ByRef oParent As TaskMgr, ByVal sPredecessorKey As String) As Boolean

    Dim lLoop As Long
    Dim sChild As String
    Dim tmChild As TaskMgr
    Dim sPairWork As String
    Dim bDoNotAddSuccessor As Boolean

    'This recursive function goes through and confirms no circular predecessors exist

    'If the task is not a parent then go no further
    If Not oParent.bParent Then Return True

    'If the task doesn't have children then go no further
    If oParent.alChildren.Count = 0 Then Return True

    'Go through the children, cover the successors
    For lLoop = 0 To oParent.alChildren.Count - 1

      sChild = oParent.alChildren(lLoop)
		
      If sPredecessorKey = sChild Then Return False

      'Now check if there are any successors to add
      'First build the pair for the child and the successor
      sPairWork = CircBuildPredPair(sChild, sPredecessorKey)

      'If by chance the child already has the successor as its predecessor then the chain is circular
      If InStr(msPredPairs, sPairWork) > 0 Then Return False

      CircAddPredPair(sPredecessorKey, sChild)

      'Now get the child's manager and recurse into this routine to do any other relationship checking for them
      tmChild = mhTasks(sChild)
      If Not CircPushPredecessorDown(tmChild, sPredecessorKey) Then Return False

    Next
    Return True

  End Function

  Protected Function CircPushSuccessorsDown(ByVal sPredecessorKey As String, ByVal sSuccessorKey As String) As Boolean

    Dim tmParent As TaskMgr

    'Start the ball rolling with getting the task manager for the task to inherit
    tmParent = mhTasks(sPredecessorKey)
    If tmParent IsNot Nothing Then If Not CircPushSuccessorDown(tmParent, sSuccessorKey) Then Return False

    Return True

  End Function

  ''' <summary>
  ''' Mirror of CircPushPredecessorDown: for "*P|S*", each descendant C of P gains "*C|S*". It fails
  ''' when S is one of the children, or when S already precedes a child.
  ''' </summary>
  Protected Function CircPushSuccessorDown(ByRef oParent As TaskMgr, ByVal sSuccessorKey As String) As Boolean

    Dim lLoop As Long
    Dim sChild As String
    Dim tmChild As TaskMgr
    Dim sPairWork As String
    Dim bDoNotAddSuccessor As Boolean

    'This recursive function goes through and confirms no circular predecessors exist

    'If the task is not a parent then go no further
    If Not oParent.bParent Then Return True

    'If the task doesn't have children then go no further
    If oParent.alChildren.Count = 0 Then Return True

    'Go through the children, cover the successors
    For lLoop = 0 To oParent.alChildren.Count - 1

      sChild = oParent.alChildren(lLoop)
		
      If sSuccessorKey = sChild Then Return False

      'Now check if there are any successors to add
      'First build the pair for the child and the successor
      sPairWork = CircBuildPredPair(sSuccessorKey, sChild)

      'If by chance the child already has the successor as its predecessor then the chain is circular
      If InStr(msPredPairs, sPairWork) > 0 Then Return False

      CircAddPredPair(sChild, sSuccessorKey)

			'Now get the child's manager and recurse into this routine to do any other relationship checking for them
			tmChild = mhTasks(sChild)
      If Not CircPushSuccessorDown(tmChild, sSuccessorKey) Then Return False

    Next
    Return True

  End Function

  ''' <summary>
  ''' Builds a table of all expanded pairs and searches from lPredecessorKey up its predecessors for
  ''' lTaskKey. The result is a boxed Boolean. Keys go into Int64 columns, so every pair key must
  ''' convert to a number.
  ''' </summary>
  Protected Function CircDetectCircularPredecessors(ByVal lTaskKey As Long, ByVal lPredecessorKey As Long) As Object

    Dim dv As DataView
    Dim dt As Object
    Dim dr As DataRow
    Dim sPairs() As String
    Dim sUnitString As String
    Dim lLoop As Long
    Dim sPredecessorKey As String
    Dim sTaskKey As String


    'We iterate down the list of predecessor pairs to find the circular predecessor.

    dt = New DataTable
    dt.Columns.Add("TaskKey", Type.GetType("System.Int64"))
    dt.Columns.Add("PredecessorKey", Type.GetType("System.Int64"))

    If Len(msPredPairs) > 0 Then
	  
			sPairs = Split(msPredPairs, "#") 'Note the same taskKey appears more than once
      For lLoop = 0 To sPairs.Length - 1
        sUnitString = sPairs(lLoop)
        sPredecessorKey = CircGetPred(sUnitString)
        sTaskKey = CircGetSucc(sUnitString)
        dr = dt.NewRow
        dr.Item("TaskKey") = sTaskKey
        dr.Item("PredecessorKey") = sPredecessorKey
        dt.Rows.Add(dr)
      Next

    End If

    dv = dt.DefaultView

    mhParentCheckedInCircDetection = New Hashtable

		If CircFindTaskKey(lTaskKey.ToString, lPredecessorKey, dv.Table.Copy.DefaultView) Then
      Return True
    Else
      Return False
    End If

  End Function

  Protected Function CircLog(ByVal sPath As String, ByVal sFindKey As String, ByVal lParentKey As Long, ByVal dv As DataView)

    Dim drv As DataRowView
    Dim sLog As String

    sLog = "FINDKEY=" & sFindKey : sLog = sLog & ControlChars.NewLine
    sLog = sLog & "PARENTKEY=" & lParentKey : sLog = sLog & ControlChars.NewLine
    For Each drv In dv
      sLog = sLog & "   PREDKEY=" & u.OverrideNull(drv("PredecessorKey"), 0L) : sLog = sLog & ControlChars.NewLine
    Next
    sLog = sLog & "====================================="  & ControlChars.NewLine

		Dim f As New StreamWriter(sPath, True)
    f.Write(sLog)
    f.Close()

  End Function

  ''' <summary>
  ''' Depth-first walk up the predecessor chain. sFindKey is the path so far joined by "|", starting
  ''' with the task being linked. A hit on any task already on the path counts as circular, not only
  ''' a hit on the start. Each recursive call gets its own copy of the table, because setting
  ''' RowFilter here on the view the caller is enumerating would change the caller's loop. Example:
  ''' pairs 1|2 and 2|3 plus the proposed 3|1, with task 1 and predecessor 3. Key 3 has predecessor
  ''' 2, which does not match "1". Key 2, with path "1|3", has predecessor 1, which matches.
  ''' </summary>
  Protected Function CircFindTaskKey(ByVal sFindKey As String, ByVal lParentKey As Long, ByVal dv As DataView) As Boolean


    Dim dt As DataTable
    Dim lParentKeyWork As Long
    Dim sChildKeyList() As String
    Dim sChildKey As String
    Dim drv As DataRowView
    Dim dv2 As DataView


		'Ensure parent has not already been checked
		If mhParentCheckedInCircDetection.ContainsKey(lParentKey.ToString) Then Return False

		' Each task is expanded at most once per detection run. This stops recursion on loops
		' already present in the pairs and keeps shared paths from being walked again.
		' CircDetectCircularPredecessors resets the table before every run.
		mhParentCheckedInCircDetection.Add(lParentKey.ToString, lParentKey)

    ' Selects the rows whose successor is lParentKey, i.e. its direct predecessors. A task with
    ' none ends this branch.
    dv.RowFilter = "TaskKey = " & lParentKey
    If dv.Count = 0 Then Return False

    'Go down the list until we find the key or arrive at the same level as the original parent
    For Each drv In dv

      'Flag the circular predecessor with the child key since we don't want to accidentally find the parent if it appears later in the list
      'as a successor.  Remember, we only need to find one circular predecessor in a chain.
      If CircInStr(sFindKey, u.OverrideNull(drv.Item("PredecessorKey"))) Then Return True

      'Unassigned tasks and in some relationship schemes, children already have the parent with this task as a child in the pred list.
      'This test will prevent the causing of a circular predecessor situation for a task which is being linked after all it child's
    'predecessors are assigned which are predecessors to the task itself or other children.

    If CircFindTaskKey(sFindKey & "|" & lParentKey.ToString, drv.Item("PredecessorKey"), dv.Table.Copy.DefaultView) Then Return True
  Next

    Return False

  End Function

  ''' <summary>
  ''' True when sStr2 equals one whole element of the "|"-separated list sStr1, so a key never
  ''' matches as part of a longer key. Example: in "12|5|7", the values 12, 5 and 7 match through
  ''' the first, last and middle checks, but 1 and 2 do not. Either string being empty gives False.
  ''' </summary>
  Protected Function CircInStr(ByVal sStr1 As String, ByVal sStr2 As String) As Boolean

    Dim sWork As String
    Dim sCompare As String
    Dim iLoc As Long
    Dim iLen As Long
    Dim sDelimiter As String

    sDelimiter = "|"

    If Len(sStr1) = 0 Or Len(sStr2) = 0 Then Return False

    'If there are no delimiters then just check for equality
    If InStr(sStr1, sDelimiter) = 0 Then
      If sStr1 = sStr2 Then
        Return True
      Else
        Return False
      End If
    Else
      'Check the first value
      sCompare = sStr2 & sDelimiter
		iLoc = sStr1.IndexOf(sDelimiter)
		iLen = iLoc + 1 'Remember to add one because the substring is zero based
      sWork = sStr1.Substring(0, iLen)

      If sWork = sCompare Then Return True

      'Check the last value
      sCompare = sDelimiter & sStr2
		iLoc = sStr1.LastIndexOf(sDelimiter)
		iLen = sStr1.Length - iLoc
      sWork = sStr1.Substring(iLoc, iLen)
      If sWork = sCompare Then Return True

      'Otherwise, it is in the middle of the strings
      If InStr(sStr1, sDelimiter & sStr2 & sDelimiter) > 0 Then Return True

      Return False
    End If

  End Function

  ''' <summary>
  ''' Fills msInvalidPreds with a comma-separated list of TaskPredecessorKey values for every link
  ''' with exactly one end inside the moved task's subtree, i.e. the task and all its descendants.
  ''' Links with both ends or neither end inside are kept. Always returns True. Both early exits
  ''' return before msInvalidPreds is reset, so its previous contents stay.
  ''' </summary>
  Protected Function CircDetectCircularPredecessorSafe(ByVal sMoveTaskKey As String) As Boolean

    Dim drv As DataRowView
    Dim sPredecessorKey As String
    Dim sTaskKey As String
    Dim bCheckValid As Boolean
    Dim lTaskPredecessorKey As Long
    Dim sWork As String


    '---------------------------------------------------------------------
    'Defect 6131 -- Problem with Checking Predecessors in Circular Checking
    '---------------------------------------------------------------------

    'If there are no tasks then there is no circular predecessor
    If mhTasks.Count = 0 Then Return True

    'If there is no circular predecessor possible
    If mdvPreds.Count = 0 Then Return True

    msInvalidPreds = ""
    CircGetTasksToMove(sMoveTaskKey, True)

    For Each drv In mdvPreds
      bCheckValid = True
      lTaskPredecessorKey = u.OverrideNull(drv("TaskPredecessorKey"), 0L)
      sTaskKey = u.OverrideNull(drv("TaskKey"), "")
      sPredecessorKey = u.OverrideNull(drv("PredecessorKey"), "")

      If mhTasksToMove.ContainsKey(sTaskKey) Or mhTasksToMove.ContainsKey(sPredecessorKey) Then
        'At least one of these keys is being moved, so we will need to check further
        If mhTasksToMove.ContainsKey(sTaskKey) And mhTasksToMove.ContainsKey(sPredecessorKey) Then
          'Both keys are being moved - this relationship is valid
          bCheckValid = True
        Else
          'One key is being moved but a key of the opposite type is staying - inconsistent
          bCheckValid = False
        End If
      End If

      If Not bCheckValid Then
        If Len(msInvalidPreds) = 0 Then
          msInvalidPreds = CStr(lTaskPredecessorKey)
        Else
          msInvalidPreds = msInvalidPreds & "," & CStr(lTaskPredecessorKey)
        End If
      End If

    Next

    Return True

  End Function

  ''' <summary>
  ''' bNewCheck is True only on the outer call, so the whole subtree lands in one table.
  ''' Hashtable.Add throws on a key already present, so a task must not be reached twice. An unknown
  ''' key adds nothing.
  ''' </summary>
  Protected Sub CircGetTasksToMove(ByVal sMoveTaskKey As String, ByVal bNewCheck As Boolean)

    Dim tmTaskToMove As TaskMgr
    Dim sChildKey As String
    Dim lLoop As Long

    If bNewCheck Then mhTasksToMove = New Hashtable

    tmTaskToMove = mhTasks(sMoveTaskKey)
    If tmTaskToMove Is Nothing Then Return

    mhTasksToMove.Add(sMoveTaskKey, sMoveTaskKey)

    If tmTaskToMove.alChildren.Count = 0 Then Return

    For lLoop = 0 To tmTaskToMove.alChildren.Count - 1
      sChildKey = tmTaskToMove.alChildren(lLoop)
      CircGetTasksToMove(sChildKey, False)
    Next

  End Sub

  ''' <summary>
  ''' Deletes the links listed by CircDetectCircularPredecessorSafe, so it must run after it. Each
  ''' key is parsed as a Long and rewritten before it goes into the statement, so only numbers reach
  ''' the SQL text. Entries that do not parse are dropped, and nothing runs if none remain.
  ''' </summary>
  Protected Sub CircRemoveCircularPredecessors()

    Dim sSQL As String
    Dim sKeys As New List(Of String)
    Dim lKey As Long


    'If there are no invalid predecessors then exit
    If Len(msInvalidPreds) = 0 Then Return

    'Only numeric keys are passed on to the statement
    For Each sKey As String In Split(msInvalidPreds, ",")
      If Long.TryParse(Trim(sKey), lKey) Then sKeys.Add(lKey.ToString)
    Next
    If sKeys.Count = 0 Then Return

		sSQL = "DELETE tTaskPredecessor WHERE TaskPredecessorKey IN (" & Join(sKeys.ToArray, ",") & ")"

    ' Reset parameters for the database call.
    d.RemoveParameters()

    d.ExecNonQuery(CommandType.Text, sSQL)

  End Sub

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
End Class
End Namespace

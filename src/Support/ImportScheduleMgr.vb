' Extends ScheduleMgr with an in-memory path for importing tasks and predecessor links into one
' project. LoadProject must run first, because it fills the task and predecessor views that
' AddTask, GetTaskKey and the predecessor methods read and change. AddTask keeps each new task in
' step in two places: a row in mdvTasks and a TaskMgr in mhTasks. ImportTaskPredecessors resolves
' task IDs through GetTaskKey before adding links, and TaskList and PredList expose the resulting
' collections so callers can report errors.
Imports System.Data.SqlClient
Imports System.Web.HttpContext
Imports WelneLio.DORLEMEXLibrary

Namespace Support
	Public Class ImportScheduleMgr
		Inherits ScheduleMgr

#Region "Import Related Methods and Properties"

#Region " Members "
		'Temporary (negative) keys for new predecessor records
		Private mlTempTaskPredecessorKey As Long
#End Region

#Region " Methods "

#Region " Initialization and Data Loading "
		Public Sub New(ByVal sConn As String, ByVal TMSettings As Config, ByVal tzs As Hashtable)
			MyBase.New(sConn, TMSettings, tzs)
		End Sub

		''' <summary>
		''' Returns the number of tasks loaded, or 0 when no task view was produced.
		''' </summary>
		Public Function LoadProject(ByVal ProjectKey As Long) As Long
			LoadViews(ProjectKey)
			LoadTasks(False)
			mbDBInterfaceRequired = False
			If Not IsNothing(mdvTasks) Then
				Return mdvTasks.Count
			Else
				Return 0
			End If
		End Function
#End Region

#Region " Add Tasks "
		''' <summary>
		''' Returns -1 when TaskID is already in use and -2 when SummaryTaskID names no known task.
		''' Otherwise it returns 0, whether or not a task was added. A blank SummaryTaskID stores
		''' SummaryTaskKey 0 and an empty parent key.
		''' </summary>
		Public Function AddTask(TaskKey As Long, DisplayOrder As Long, TaskType As Short, SummaryTaskID As String, TaskID As String, TaskName As String) As Short
			Dim lSummaryTaskKey As Long

			If TaskID.Length > 0 Then
				If GetTaskKey(TaskID) <> 0 Then
					Return -1
				End If
			End If

			' The summary task must already be added, so summary tasks have to come before their
			' children in import order.
			If SummaryTaskID.Length > 0 Then
				lSummaryTaskKey = GetTaskKey(SummaryTaskID)
				If lSummaryTaskKey = 0 Then
					Return -2
				End If
			End If

			If Not IsNothing(mdvTasks) Then
				Dim newRow As DataRow = mdvTasks.Table.NewRow()
				If Not IsNothing(newRow) Then
					newRow("TaskKey") = TaskKey
					newRow("TaskType") = TaskType
					newRow("SummaryTaskKey") = lSummaryTaskKey
					newRow("TaskID") = TaskID
					newRow("TaskName") = TaskName
					newRow("ScheduleTask") = 0
					newRow("MoneyTask") = 0
					newRow("TrackBudget") = 0
					newRow("DisplayOrder") = DisplayOrder
					mdvTasks.Table.Rows.Add(newRow)
					Dim oTask As New TaskMgr
					With oTask
						.sKey = TaskKey
						.lTaskKey = TaskKey
						.iTaskType = TaskType
						If lSummaryTaskKey = 0 Then
							.sParentKey = ""
						Else
							.sParentKey = lSummaryTaskKey
						End If
						.sTaskID = TaskID
						.sTaskName = TaskName
						.iScheduleTask = 0
						.iMoneyTask = 0
						.iTrackBudget = 0
						.dDisplayOrder = DisplayOrder
					End With
					' Hashtable.Add throws on a duplicate key, so two tasks with the same TaskKey
					' raise an exception here after the row is already added.
					mhTasks.Add(oTask.sKey, oTask)
				End If
			End If
		End Function
#End Region

#Region " Add Task Predecessor Relationships "
		Private Sub AddTaskPredecessor(TaskKey As Long, PredecessorKey As Long)
			If Not IsNothing(mdvPreds) Then
				Dim newRow As DataRow = mdvPreds.Table.NewRow()
				If Not IsNothing(newRow) Then
					' The first link added gets -1 and the next gets -2, so links added by one
					' instance never share a temporary key.
					mlTempTaskPredecessorKey -= 1
					newRow("TaskPredecessorKey") = mlTempTaskPredecessorKey
					newRow("TaskKey") = TaskKey
					newRow("PredecessorKey") = PredecessorKey
					mdvPreds.Table.Rows.Add(newRow)
				End If
			End If
		End Sub
#End Region


#Region " Task helper functions "
		Public Function GetTaskKey(ByVal TaskID As String) As Long
			Dim lTaskKey As Long
			If TaskID.Length > 0 Then
				' Single quotes are doubled for the filter literal. The filter is cleared
				' afterwards so that later readers of mdvTasks see every row. The result is 0 for
				' a blank or unknown ID.
				mdvTasks.RowFilter = "TaskID = '" & Replace(TaskID, "'", "''") & "'"
				If mdvTasks.Count > 0 Then
					lTaskKey = u.OverrideNull(mdvTasks(0)("TaskKey"), 0)
				End If
				mdvTasks.RowFilter = ""
			End If
			Return lTaskKey
		End Function
#End Region

#Region "Predecessor methods"

		''' <summary>
		''' Predecessors is a "|"-separated list of task IDs. Returns False for an unknown ID or a
		''' circular link, and True once every link is added.
		''' </summary>
		Public Function ImportTaskPredecessors(ProjectKey As Long, TaskKey As Long, Predecessors As String) As Boolean
			If Predecessors.Length > 0 Then
				Dim aPredecessors() As String = Predecessors.Split("|"c)
				Dim j As Integer
				Dim sPredecessor As String
				Dim lPredecessorKey As Long
				Dim lLB As Integer = aPredecessors.GetLowerBound(0)
				Dim lUB As Integer = aPredecessors.GetUpperBound(0)

				' Empty entries, as in "T1||T2", are skipped. Processing stops at the first
				' failure, and links already added for earlier IDs stay in place.
				For j = lLB To lUB
					sPredecessor = aPredecessors(j)
					If sPredecessor.Length > 0 Then

						lPredecessorKey = GetTaskKey(sPredecessor)
						If lPredecessorKey = 0 Then
							Return False
						End If

						If Not CheckCircularPredecessor(ProjectKey, TaskKey, lPredecessorKey) Then
							AddTaskPredecessor(TaskKey, lPredecessorKey)
						Else
							Return False
						End If

					End If

				Next
				Return True
			End If

		End Function

		Public Sub ImportSetProjectOrder()
			UISetProjectOrder("", 0, 0)
		End Sub


#End Region

#End Region
#End Region

#Region "Expose Data for Errors"
		''' <summary>
		''' Returns the live hashtable itself, so changes made through it affect this manager.
		''' </summary>
		Public ReadOnly Property TaskList() As Hashtable
			Get
				Return mhTasks
			End Get
		End Property

		Public ReadOnly Property PredList() As DataView
			Get
				Return mdvPreds
			End Get
		End Property
#End Region

	End Class

End Namespace

Option Explicit On
Imports WelneLio.Support.Common
Namespace Support
Public Class CheckProjectPredecessors
	Public Sub run(conn As String, predCompanyKey As Long, TMSettings As Config, tzs As Hashtable)
		Dim oDL As New DAL(conn)
		Dim u As New Utilities
		Dim hasError As Boolean = False
		Dim SchedMgr As New ScheduleMgr(conn, TMSettings, tzs)


		' Reads one row per predecessor link of every task in every project of the given company.
		Dim dt As DataTable = oDL.ExecuteDataTable(CommandType.Text, "Select t.ProjectKey, t.TaskKey, tp.PredecessorKey from tTask t (nolock) inner join tTaskPredecessor tp (nolock) on t.TaskKey = tp.TaskKey inner join tProject p (nolock) on t.ProjectKey = p.ProjectKey where p.CompanyKey = " & predCompanyKey)
		For Each dr As DataRow In dt.Rows
			' Each link is checked on its own by the schedule manager; when the check returns True
			' the link is logged, and the loop carries on either way, so one flagged link does not
			' stop the scan.
			If SchedMgr.CheckCircularPredecessor(CLng(dr("ProjectKey")), CLng(dr("TaskKey")), CLng(dr("PredecessorKey"))) Then
				If hasError = False Then
					hasError = True
				End If
				' The message names all three keys so the flagged link can be found.
				u.LogMessage("Predecessor Error on ProjectKey: " & u.OverrideBlank(dr("ProjectKey"), 0L, "") & " TaskKey: " & u.OverrideBlank(dr("TaskKey"), 0L, "") & " PredecessorKey: " & u.OverrideBlank(dr("PredecessorKey"), 0L, ""), False, True)
			End If
		Next
	End Sub
End Class
End Namespace

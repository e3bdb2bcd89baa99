''' <summary>ScheduleUpdate: one pass reschedules every active project of every unlocked company and writes the dates back.</summary>
Public Class ScheduleUpdateTests
    <Fact>
    Public Sub SchedulesTasksAroundWeekendsAndCompanyBlockoutAndRollsUpProject()
        ' Company 1, project 100 from Monday 1/7/2030 (Mon-Fri), Tuesday 1/8 blocked out for the company.
        ' Task 201 takes 3 days, task 202 (2 days) follows it.
        Dim sTaskCols As String() = {"TaskType", "TaskKey", "SubtaskCount", "SummaryTaskKey", "TaskName", "TaskID", "TaskConstraint",
            "ConstraintDayOfTheWeek", "Duration", "ConstraintDate", "ActStart", "ActComplete", "EventStart", "EventEnd", "WorkAnyDay",
            "ExcludeFromStatus", "PercComp", "PercCompSeparate", "MustFinishOnPredComplete", "ScheduleTask", "MoneyTask", "TrackBudget",
            "ProjectOrder", "DisplayOrder", "TaskLevel", "PlanStart", "PlanComplete", "BudgetTaskKey", "PredecessorsComplete",
            "RecurringFreq", "RecurringParentKey"}
        Dim xTasks = <result>
                         <%= From c In sTaskCols Select <col name=<%= c %> type=<%= If(c Like "*Start" OrElse c Like "*Complete" AndAlso c <> "PredecessorsComplete" OrElse c Like "*Date" OrElse c = "EventEnd", "datetime", If(c = "TaskName" OrElse c = "TaskID", "nvarchar(50)", "int")) %>/> %>
                         <row TaskType="2" TaskKey="201" TaskName="Design" TaskID="1" TaskConstraint="0" Duration="3" PercComp="50" ScheduleTask="1"/>
                         <row TaskType="2" TaskKey="202" TaskName="Build" TaskID="2" TaskConstraint="0" Duration="2" PercComp="0" ScheduleTask="1"/>
                     </result>
        Dim sScript As String =
            <script>
                <reply sql="Customizations From tCompany c">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CompanyName" type="nvarchar(50)"/><col name="AutoScheduleProjects" type="int"/>
                        <col name="RescheduleProjects" type="datetime"/><col name="UseOffice" type="int"/><col name="ScheduleByOffice" type="int"/>
                        <col name="Customizations" type="nvarchar(50)"/>
                        <row CompanyKey="1" CompanyName="Acme" AutoScheduleProjects="0" UseOffice="0" ScheduleByOffice="0" Customizations=""/>
                    </result>
                </reply>
                <reply sql="As OfficeCount">
                    <result><col name="OfficeCount" type="int"/><row OfficeCount="0"/></result>
                </reply>
                <reply sql="Select ProjectKey from tProject">
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="100"/></result>
                </reply>
                <reply proc="sptPreferenceGet">
                    <result>
                        <col name="AutoScheduleProjects" type="int"/><col name="ActualDateUpdatesPlan" type="int"/>
                        <col name="AutoScheduleTaskEndDate" type="int"/><col name="Customizations" type="nvarchar(50)"/>
                        <row AutoScheduleProjects="0" ActualDateUpdatesPlan="1" AutoScheduleTaskEndDate="0" Customizations=""/>
                    </result>
                </reply>
                <reply sql="AS MaxPlanComplete">
                    <result><col name="MaxPlanComplete" type="datetime"/><row MaxPlanComplete="2030-01-09"/></result>
                </reply>
                <reply proc="sptScheduleProcessLogStart">
                    <out name="@ScheduleProcessKey" value="6f9619ff-8b86-d011-b42d-00c04fc964ff"/>
                </reply>
                <reply proc="sptProjectGet">
                    <result>
                        <col name="StartDate" type="datetime"/><col name="CompleteDate" type="datetime"/><col name="ScheduleDirection" type="int"/>
                        <col name="ProjectNumber" type="nvarchar(50)"/><col name="OfficeKey" type="int"/>
                        <col name="AutoScheduleProjects" type="int"/><col name="CompanyAutoScheduleProjects" type="int"/>
                        <col name="ActualDateUpdatesPlan" type="int"/><col name="CompanyActualDateUpdatesPlan" type="int"/>
                        <col name="AutoScheduleTaskEndDate" type="int"/><col name="CompanyAutoScheduleTaskEndDate" type="int"/>
                        <col name="WorkSun" type="int"/><col name="WorkMon" type="int"/><col name="WorkTue" type="int"/><col name="WorkWed" type="int"/>
                        <col name="WorkThur" type="int"/><col name="WorkFri" type="int"/><col name="WorkSat" type="int"/>
                        <row StartDate="2030-01-07" ScheduleDirection="1" ProjectNumber="P100" OfficeKey="0" AutoScheduleProjects="0"
                            ActualDateUpdatesPlan="1" AutoScheduleTaskEndDate="0"
                            WorkSun="0" WorkMon="1" WorkTue="1" WorkWed="1" WorkThur="1" WorkFri="1" WorkSat="0"/>
                    </result>
                </reply>
                <reply proc="sptBlockoutCacheGet" return="1">
                    <result>
                        <col name="BlockoutData" type="nvarchar(max)"/>
                        <row BlockoutData='[{"CalendarDate":"20300108","UserKey":0,"Subject":"Closed","EventStart":"2030-01-08T00:00:00","EventEnd":"2030-01-09T00:00:00"}]'/>
                    </result>
                </reply>
                <reply proc="spScheduleGetTasks"><%= xTasks %></reply>
                <reply proc="sptTaskGetProjectPredecessorList">
                    <result>
                        <col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/><col name="Lag" type="int"/>
                        <col name="InWeeks" type="int"/><col name="CrossProject" type="int"/><col name="PredecessorPercComp" type="int"/>
                        <row TaskKey="202" PredecessorKey="201" Lag="0" InWeeks="0" CrossProject="0"/>
                    </result>
                </reply>
                <reply proc="sptTaskPredecessorGetCrossProject">
                    <result><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply sql="SELECT tu.*, t.PlanStart">
                    <result><col name="TaskUserKey" type="int"/></result>
                </reply>
            </script>.ToString()

        Using h As New JobHarness(sScript)
            h.Run(Support.Process.enService.ScheduleUpdate)

            ' Task 201: Mon 1/7, skips the blocked Tuesday, ends Thu 1/10. Task 202 starts the next work day and
            ' runs over the weekend to Mon 1/14.
            Dim colInserts = h.Calls("INSERT #tTask")
            Assert.Equal(2, colInserts.Count)
            Assert.Contains("'01/07/30', '01/10/30', NULL , NULL ,3, 50", colInserts.Single(Function(r) r.Text.Contains("( 2, 201, 0 ")).Text)
            Assert.Contains("'01/11/30', '01/14/30', NULL , NULL ,2, 0", colInserts.Single(Function(r) r.Text.Contains("( 2, 202, 0 ")).Text)
            Assert.Equal(100, CInt(Assert.Single(h.Calls("spScheduleUpdateTasks")).Param("@ProjectKey")))

            ' Project: 5 work days from 1/7 to 1/14, percent complete weighted by duration: 3 x 50 / 5 = 30.
            Dim oRollup = Assert.Single(h.Calls("sptProjectRollupSchedule"))
            Assert.Equal(100, CInt(oRollup.Param("@ProjectKey")))
            Assert.Equal(30, CInt(oRollup.Param("@PercComp")))
            Assert.Equal(5, CInt(oRollup.Param("@Duration")))

            Assert.Single(h.Calls("sptScheduleProcessLogEnd"))
            Assert.Equal(100, CInt(Assert.Single(h.Calls("spScheduleRolldownAssignments")).Param("@ProjectKey")))
            Assert.Single(h.Calls("Update tPreference Set"))
            Assert.Empty(h.Calls("spScheduleProcessGetMissed"))
        End Using
    End Sub
End Class

''' <summary>ScheduleUpdate: one pass reschedules every active project of every unlocked company and writes the dates back.</summary>
Public Class ScheduleUpdateTests
    ''' <summary>
    ''' Company 1 (no offices) with its one active project 100, Mon-Fri from sStart, the project's last plan date
    ''' sMaxPlanComplete, and the day dteBlockout closed for lUserKey (0: the company, -1: everyone).
    ''' </summary>
    Private Shared Function Project(sStart As String, sMaxPlanComplete As String, dteBlockout As Date, lUserKey As Integer) As XElement()
        ' Braces are doubled for String.Format, and {0} and {2} are the blocked day and the day
        ' after. For example, #1/8/2030# with 0 gives CalendarDate "20300108", UserKey 0 and an
        ' event from 2030-01-08T00:00:00 to 2030-01-09T00:00:00, one whole day closed.
        Dim sBlockout As String = String.Format("[{{""CalendarDate"":""{0:yyyyMMdd}"",""UserKey"":{1},""Subject"":""Closed"",""EventStart"":""{0:yyyy-MM-dd}T00:00:00"",""EventEnd"":""{2:yyyy-MM-dd}T00:00:00""}}]", dteBlockout, lUserKey, dteBlockout.AddDays(1))
        ' The replies, matched by SQL fragment or procedure name, describe company 1 with office
        ' use off and no offices, and its one project 100. They also give the preference flags,
        ' the last plan date, the project row with its start, ScheduleDirection 1 and
        ' Monday-to-Friday work days, and the blockout cache holding sBlockout.
        Return {<reply sql="Customizations From tCompany c">
                    <result>
                        <col name="CompanyKey" type="int"/><col name="CompanyName" type="nvarchar(50)"/><col name="AutoScheduleProjects" type="int"/>
                        <col name="RescheduleProjects" type="datetime"/><col name="UseOffice" type="int"/><col name="ScheduleByOffice" type="int"/>
                        <col name="Customizations" type="nvarchar(50)"/>
                        <row CompanyKey="1" CompanyName="Acme" AutoScheduleProjects="0" UseOffice="0" ScheduleByOffice="0" Customizations=""/>
                    </result>
                </reply>,
                <reply sql="As OfficeCount">
                    <result><col name="OfficeCount" type="int"/><row OfficeCount="0"/></result>
                </reply>,
                <reply sql="Select ProjectKey from tProject">
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="100"/></result>
                </reply>,
                <reply proc="sptPreferenceGet">
                    <result>
                        <col name="AutoScheduleProjects" type="int"/><col name="ActualDateUpdatesPlan" type="int"/>
                        <col name="AutoScheduleTaskEndDate" type="int"/><col name="Customizations" type="nvarchar(50)"/>
                        <row AutoScheduleProjects="0" ActualDateUpdatesPlan="1" AutoScheduleTaskEndDate="0" Customizations=""/>
                    </result>
                </reply>,
                <reply sql="AS MaxPlanComplete">
                    <result><col name="MaxPlanComplete" type="datetime"/><row MaxPlanComplete=<%= sMaxPlanComplete %>/></result>
                </reply>,
                <reply proc="sptProjectGet">
                    <result>
                        <col name="StartDate" type="datetime"/><col name="CompleteDate" type="datetime"/><col name="ScheduleDirection" type="int"/>
                        <col name="ProjectNumber" type="nvarchar(50)"/><col name="OfficeKey" type="int"/>
                        <col name="AutoScheduleProjects" type="int"/><col name="CompanyAutoScheduleProjects" type="int"/>
                        <col name="ActualDateUpdatesPlan" type="int"/><col name="CompanyActualDateUpdatesPlan" type="int"/>
                        <col name="AutoScheduleTaskEndDate" type="int"/><col name="CompanyAutoScheduleTaskEndDate" type="int"/>
                        <col name="WorkSun" type="int"/><col name="WorkMon" type="int"/><col name="WorkTue" type="int"/><col name="WorkWed" type="int"/>
                        <col name="WorkThur" type="int"/><col name="WorkFri" type="int"/><col name="WorkSat" type="int"/>
                        <row StartDate=<%= sStart %> ScheduleDirection="1" ProjectNumber="P100" OfficeKey="0" AutoScheduleProjects="0"
                            ActualDateUpdatesPlan="1" AutoScheduleTaskEndDate="0"
                            WorkSun="0" WorkMon="1" WorkTue="1" WorkWed="1" WorkThur="1" WorkFri="1" WorkSat="0"/>
                    </result>
                </reply>,
                <reply proc="sptBlockoutCacheGet" return="1">
                    <result><col name="BlockoutData" type="nvarchar(max)"/><row BlockoutData=<%= sBlockout %>/></result>
                </reply>}
    End Function

    ''' <summary>
    ''' This test chains two tasks through a weekend and a company blockout, then checks the project
    ''' rollup that follows.
    ''' </summary>
    <Fact>
    Public Sub SchedulesTasksAroundWeekendsAndCompanyBlockoutAndRollsUpProject()
        ' Company 1, project 100 from Monday 1/7/2030 (Mon-Fri), Tuesday 1/8 blocked out for the company.
        ' Task 201 takes 3 days, task 202 (2 days) follows it.
        Dim xTasks = JobHarness.TaskResult(<row TaskType="2" TaskKey="201" TaskName="Design" TaskID="1" TaskConstraint="0" Duration="3" PercComp="50" ScheduleTask="1"/>,
                                <row TaskType="2" TaskKey="202" TaskName="Build" TaskID="2" TaskConstraint="0" Duration="2" PercComp="0" ScheduleTask="1"/>)
        ' The process log start hands back a key through its output parameter. Task 202 has 201 as
        ' its predecessor with no lag, no cross-project predecessor is returned, and the
        ' assignment query returns no rows.
        Dim sScript As String =
            <script>
                <%= Project("2030-01-07", "2030-01-09", #1/8/2030#, 0) %>
                <reply proc="sptScheduleProcessLogStart">
                    <out name="@ScheduleProcessKey" value="6f9619ff-8b86-d011-b42d-00c04fc964ff"/>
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
            ' There is one #tTask insert per task; each holds the computed plan dates as MM/dd/yy
            ' strings, then the duration and the percent complete.
            Assert.Equal(2, colInserts.Count)
            ' The fragment "( 2, 201, 0 " picks task 201's insert by its task type and key. Its
            ' text must then hold the start, the completion, two NULL dates, duration 3 and
            ' percent 50, in that order.
            Assert.Contains("'01/07/30', '01/10/30', NULL , NULL ,3, 50", colInserts.Single(Function(r) r.Text.Contains("( 2, 201, 0 ")).Text)
            ' With zero lag, 202 starts on the work day after 201 completes. Counting Fri 1/11 as
            ' day 1 and skipping 1/12 and 1/13 gives Mon 1/14 as day 2.
            Assert.Contains("'01/11/30', '01/14/30', NULL , NULL ,2, 0", colInserts.Single(Function(r) r.Text.Contains("( 2, 202, 0 ")).Text)
            ' The task update runs once, for project 100 only.
            Assert.Equal(100, CInt(Assert.Single(h.Calls("spScheduleUpdateTasks")).Param("@ProjectKey")))

            ' Project: 5 work days from 1/7 to 1/14, percent complete weighted by duration: 3 x 50 / 5 = 30.
            Dim oRollup = Assert.Single(h.Calls("sptProjectRollupSchedule"))
            Assert.Equal(100, CInt(oRollup.Param("@ProjectKey")))
            Assert.Equal(30, CInt(oRollup.Param("@PercComp")))
            ' Duration counts the work days 1/7, 1/9, 1/10, 1/11 and 1/14; it equals 3 + 2 here
            ' only because the two tasks run back to back.
            Assert.Equal(5, CInt(oRollup.Param("@Duration")))

            ' The pass closes its process log once, rolls assignments down for project 100 and
            ' updates tPreference once; the test expects no call to the missed-process lookup.
            Assert.Single(h.Calls("sptScheduleProcessLogEnd"))
            Assert.Equal(100, CInt(Assert.Single(h.Calls("spScheduleRolldownAssignments")).Param("@ProjectKey")))
            Assert.Single(h.Calls("Update tPreference Set"))
            Assert.Empty(h.Calls("spScheduleProcessGetMissed"))
        End Using
    End Sub

    ''' <summary>
    ''' Here the blockout carries UserKey -1. The project's sptProjectGetWorkDays row adds Saturday,
    ''' which sptProjectGet's Monday-to-Friday row leaves out: the task dates follow the latter,
    ''' while the hour spread follows the former.
    ''' </summary>
    <Fact>
    Public Sub SpreadsHoursOverProjectDaysAndBlockoutsAndFollowsOtherProjectsPredecessor()
        ' Project 100 spreads hours Monday-Saturday (WeekendBucket 1); Sunday 1/20/2030 is blocked out for everyone.
        ' Task 321 (2 days, from Monday 3/4/2030) has only a predecessor in another project, ending Friday 3/8.
        ' Assignments 703 (works any day, 9 h) and 702 (18 h) of the project both run Monday 1/14 to Wednesday 1/23.
        Dim sScript As String =
            <script>
                <%= Project("2030-03-04", "2030-03-05", #1/20/2030#, -1) %>
                <reply proc="spScheduleGetTasks"><%= JobHarness.TaskResult(<row TaskType="2" TaskKey="321" TaskName="Fit" TaskID="1" TaskConstraint="0" Duration="2" PercComp="0" ScheduleTask="1"/>) %></reply>
                <reply proc="sptTaskGetProjectPredecessorList">
                    <result><col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/></result>
                </reply>
                <reply proc="sptTaskPredecessorGetCrossProject">
                    <result>
                        <col name="TaskKey" type="int"/><col name="PredecessorKey" type="int"/><col name="Lag" type="int"/>
                        <col name="PredPlanStart" type="datetime"/><col name="PredPlanComplete" type="datetime"/><col name="PredPlanDuration" type="int"/>
                        <row TaskKey="321" PredecessorKey="901" Lag="0" PredPlanStart="2030-03-06" PredPlanComplete="2030-03-08" PredPlanDuration="3"/>
                    </result>
                </reply>
                <reply sql="SELECT tu.*, t.PlanStart">
                    <result>
                        <col name="TaskUserKey" type="int"/><col name="Hours" type="decimal(9,2)"/><col name="PlanStart" type="datetime"/>
                        <col name="PlanComplete" type="datetime"/><col name="PlanDuration" type="int"/><col name="WorkAnyDay" type="int"/><col name="ProjectKey" type="int"/>
                        <row TaskUserKey="703" Hours="9" PlanStart="2030-01-14" PlanComplete="2030-01-23" PlanDuration="8" WorkAnyDay="1" ProjectKey="100"/>
                        <row TaskUserKey="702" Hours="18" PlanStart="2030-01-14" PlanComplete="2030-01-23" PlanDuration="8" WorkAnyDay="0" ProjectKey="100"/>
                    </result>
                </reply>
                <reply proc="sptProjectGetWorkDays">
                    <result>
                        <col name="ProjectKey" type="int"/><col name="WeekendBucket" type="int"/><col name="BucketPerWeek" type="int"/>
                        <col name="WorkSun" type="int"/><col name="WorkMon" type="int"/><col name="WorkTue" type="int"/><col name="WorkWed" type="int"/>
                        <col name="WorkThur" type="int"/><col name="WorkFri" type="int"/><col name="WorkSat" type="int"/>
                        <row ProjectKey="100" WeekendBucket="1" BucketPerWeek="0" WorkSun="0" WorkMon="1" WorkTue="1" WorkWed="1" WorkThur="1" WorkFri="1" WorkSat="1"/>
                    </result>
                </reply>
                <reply proc="sptTaskUserHourGet">
                    <result><col name="Offset" type="int"/><col name="Hours" type="decimal(9,2)"/></result>
                    <result><col name="WorkDate" type="datetime"/><col name="ActualHours" type="decimal(9,2)"/></result>
                </reply>
                <reply proc="sptTaskUserHourDelete">
                    <out name="@TaskUserHourLogKey" value="6f9619ff-8b86-d011-b42d-00c04fc964ff"/>
                </reply>
            </script>.ToString()

        ' sptTaskUserHourGet returns empty results for existing hours and for actual hours. The
        ' expected weekly totals add up to each assignment's full Hours, 9 and 18.
        Using h As New JobHarness(sScript)
            h.Run(Support.Process.enService.ScheduleUpdate)

            ' The predecessor in the other project moves task 321 to the next work days, Monday 3/11 and Tuesday 3/12.
            Assert.Contains("'03/11/30', '03/12/30'", Assert.Single(h.Calls("INSERT #tTask")).Text)

            ' Week of 1/14 and week of 1/21, per assignment. 703: 9 days (Sunday blocked), 1 h a day: 6 and 3.
            ' 702, a later assignment of the same project: 9 Monday-Saturday days, 2 h a day: 12 and 6.
            Dim HoursOf = Function(lKey As Integer) h.Calls("sptTaskUserHourUpdate").Where(Function(r) CInt(r.Param("@TaskUserKey")) = lKey).Select(Function(r) CDec(r.Param("@Hours")))
            ' Each update call carries one week's total. HoursOf keeps the call order, so the week
            ' of 1/14 must come before the week of 1/21.
            Assert.Equal({6D, 3D}, HoursOf(703))
            ' For 702, which does not work any day, Sunday 1/20 is excluded both as a non-work day
            ' and as the blockout, so its hours spread over the same 9 days as 703's.
            Assert.Equal({12D, 6D}, HoursOf(702))
        End Using
    End Sub
End Class

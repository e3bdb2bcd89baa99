''' <summary>ProjectRollup: one pass drains the time, project, campaign and burn chart queues and looks for bucket recalcs.</summary>
Public Class ProjectRollupTests
    ''' <summary>
    ''' One pass loops over each queue until it answers 0, rolls up each key it handed out, and then
    ''' runs the recalc query once.
    ''' </summary>
    <Fact>
    Public Sub DrainsEachQueueAndRollsUpEveryItem()
        Dim sScript As String =
            <script>
                <reply proc="sptTimeRollupQueueGetNext" times="2" return="1">
                    <result><col name="ProjectKey" type="int"/><row ProjectKey="5"/></result>
                </reply>
                <reply proc="sptCampaignRollupQueueGetNext" times="1" return="1">
                    <result><col name="CampaignKey" type="int"/><row CampaignKey="9"/></result>
                </reply>
                <reply proc="sptBurnChartQueueGetNext" times="1" return="1">
                    <result><col name="Entity" type="nvarchar(50)"/><col name="EntityKey" type="int"/><row Entity="tRetainer" EntityKey="3"/></result>
                </reply>
                <reply proc="sptBurnChartQueueGetNext" times="1" return="1">
                    <result><col name="Entity" type="nvarchar(50)"/><col name="EntityKey" type="int"/><row EntityKey="4"/></result>
                </reply>
                <reply sql="tu.RecalcRequired = 1">
                    <result><col name="CompanyKey" type="int"/></result>
                </reply>
            </script>.ToString()

        Using h As New JobHarness(sScript)
            h.Run(Support.Process.enService.ProjectRollup)

            ' The time queue hands out project 5 twice, then answers 0, which ends the loop.
            Assert.Equal({5L, 5L}, h.Calls("sptTimeRollupUpdate").Select(Function(r) CLng(r.Param("@ProjectKey"))))
            ' There are three calls: two that hand out project 5 and the one that ended the loop.
            Assert.Equal(3, h.Calls("sptTimeRollupQueueGetNext").Count)
            ' The project queue update runs once for the pass, not once per item.
            Assert.Single(h.Calls("sptProjectRollupQueueUpdate"))
            ' The campaign queue hands out one item, so campaign 9 is rolled up once.
            Assert.Equal(9L, CLng(Assert.Single(h.Calls("sptCampaignRollupUpdate")).Param("@CampaignKey")))

            ' Burn chart: the entity picks the key parameter; a missing entity counts as a project.
            Dim colBurn = h.Calls("spBurnChart").Where(Function(r) r.Text.Equals("spBurnChart", StringComparison.OrdinalIgnoreCase)).ToList()
            ' The exact-text filter keeps only spBurnChart procedure calls, one for each of the
            ' two queue items.
            Assert.Equal(2, colBurn.Count)
            ' The entity tRetainer sends its key 3 as @RetainerKey.
            Assert.Equal(3L, CLng(colBurn(0).Param("@RetainerKey")))
            ' The second row has no Entity, so its key 4 goes out as @ProjectKey.
            Assert.Equal(4L, CLng(colBurn(1).Param("@ProjectKey")))
            Assert.Equal(1, CInt(colBurn(1).Param("@FromQueue")))

            ' The recalc query's result has columns but no rows.
            Assert.Single(h.Calls("tu.RecalcRequired = 1"))
        End Using
    End Sub
End Class

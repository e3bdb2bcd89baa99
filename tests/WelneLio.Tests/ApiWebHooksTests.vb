''' <summary>
''' The ApiWebHooks job: each queued change is fetched from the web application's public API (the entity key
''' encrypted in the query) and posted to the subscriber's URL; deletions post the encrypted keys. Delivered rows are
''' archived, failed ones get another attempt, and rows that have had ten attempts are archived as given up.
''' </summary>
Public Class ApiWebHooksTests
    ''' <summary>The SQL script: the queued changes sRows (rows of sptApiQueueGetList).</summary>
    Private Shared Function Queue(sRows As String) As String
        Return "<script><reply proc='sptApiQueueGetList'><result>" &
            "<col name='Action' type='nvarchar(1)'/><col name='Attempts' type='int'/><col name='Entity' type='nvarchar(50)'/>" &
            "<col name='EntityKey' type='int'/><col name='Url' type='nvarchar(200)'/><col name='APIAccessToken' type='nvarchar(50)'/>" &
            "<col name='UserToken' type='nvarchar(50)'/><col name='CompanyKey' type='int'/><col name='ActionDate' type='datetime'/>" &
            "<col name='ApiHookKey' type='int'/><col name='ProjectNumber' type='nvarchar(50)'/><col name='ProjectName' type='nvarchar(50)'/>" &
            sRows & "</result></reply></script>"
    End Function

    ''' <summary>The entity key as the job puts it in a URL: encrypted, then URL-token encoded.</summary>
    Private Shared Function Key(sKey As String) As String
        Return System.Web.HttpServerUtility.UrlTokenEncode(System.Text.Encoding.UTF8.GetBytes(New Utilities().Encrypt(sKey, True, True)))
    End Function

    <Fact>
    Public Sub PostsChangedAndDeletedRecordsToSubscribersAndArchivesThem()
        Dim sSql As String = Queue(
            "<row Action='U' Attempts='0' Entity='tTask' EntityKey='501' Url='http://localhost:8088/hooks/a' APIAccessToken='tok' UserToken='ut' CompanyKey='7' ActionDate='2026-01-02 10:00:00' ApiHookKey='11'/>" &
            "<row Action='D' Attempts='0' Entity='tProject' EntityKey='77' Url='http://localhost:8088/hooks/b' CompanyKey='7' ActionDate='2026-01-02 11:00:00' ApiHookKey='12' ProjectNumber='P-1' ProjectName='Roof'/>")
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/api/beta1/tasks"><body>{"data":{"TaskName":"Frame walls"}}</body></reply>
                                  <reply method="POST" path="/hooks/*"><body>ok</body></reply>
                              </script>.ToString()
        Using h As New JobHarness(sSql, sHttp)
            h.Run(Support.Process.enService.ApiWebHooks)

            Dim colHttp = h.Http.Log.Where(Function(r) r.Path.StartsWith("/api/") OrElse r.Path.StartsWith("/hooks/")).ToList()
            Assert.Equal(3, colHttp.Count)
            Assert.Equal("IncludeTaskUser=true&taskKey=" & Key("501"), colHttp(0).Query)
            Assert.Equal("tok", colHttp(0).Headers("APIAccessToken"))
            Assert.Equal("/hooks/a", colHttp(1).Path)
            Assert.Equal("{""data"":{""TaskName"":""Frame walls""}}", colHttp(1).Body)
            Assert.Equal("/hooks/b", colHttp(2).Path)
            Assert.StartsWith("[{", colHttp(2).Body)
            Assert.Contains("""ProjectKey"":""" & Key("77") & """", colHttp(2).Body)
            Assert.Contains("""ProjectName"":""Roof""", colHttp(2).Body)

            Dim colArchived = h.Calls("sptApiQueueArchive")
            Assert.Equal({501, 77}, colArchived.Select(Function(r) CInt(r.Param("@EntityKey"))))
            Assert.Equal({"http://localhost:8088/hooks/a", "http://localhost:8088/hooks/b"}, colArchived.Select(Function(r) CStr(r.Param("@TargetUrl"))))
            Assert.All(colArchived, Sub(r) Assert.False(CBool(r.Param("@ExceededAttempts"))))
            Assert.Empty(h.Calls("sptApiQueueUpdateAttempts"))
        End Using
    End Sub

    ''' <summary>A subscriber that answers with an error counts an attempt; a row with ten attempts is given up unsent.</summary>
    <Fact>
    Public Sub FailedDeliveryCountsAnAttemptAndTenthAttemptIsGivenUp()
        Dim sSql As String = Queue(
            "<row Action='D' Attempts='10' Entity='tTodo' EntityKey='5' Url='http://localhost:8088/hooks/gone' CompanyKey='7' ApiHookKey='21'/>" &
            "<row Action='U' Attempts='3' Entity='tTodo' EntityKey='6' Url='http://localhost:8088/hooks/down' APIAccessToken='tok' UserToken='ut' CompanyKey='7' ApiHookKey='22'/>")
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/api/beta1/todos"><body>{"data":{"TodoKey":"6"}}</body></reply>
                                  <reply method="POST" path="/hooks/down" status="500"><body>down</body></reply>
                              </script>.ToString()
        Using h As New JobHarness(sSql, sHttp)
            h.Run(Support.Process.enService.ApiWebHooks)

            Assert.DoesNotContain(h.Http.Log, Function(r) r.Path = "/hooks/gone")
            Assert.Contains(h.Http.Log, Function(r) r.Path = "/hooks/down")
            Dim oArchived As SqlServerStandIn.Request = Assert.Single(h.Calls("sptApiQueueArchive"))
            Assert.Equal(5, CInt(oArchived.Param("@EntityKey")))
            Assert.True(CBool(oArchived.Param("@ExceededAttempts")))
            Dim oAttempt As SqlServerStandIn.Request = Assert.Single(h.Calls("sptApiQueueUpdateAttempts"))
            Assert.Equal(6, CInt(oAttempt.Param("@EntityKey")))
        End Using
    End Sub

    ''' <summary>Each row is judged by its own reply: errors of a refused delete or of a failed fetch do not fail the next row.</summary>
    <Fact>
    Public Sub DeliveredRowAfterAFailedCallIsArchived()
        Dim sSql As String = Queue(
            "<row Action='D' Attempts='0' Entity='tProject' EntityKey='77' Url='http://localhost:8088/hooks/refuse' CompanyKey='7' ApiHookKey='31'/>" &
            "<row Action='I' Attempts='0' Entity='tBrainLog' EntityKey='601' Url='http://localhost:8088/hooks/ok' CompanyKey='7' ApiHookKey='35'/>" &
            "<row Action='U' Attempts='0' Entity='tTodo' EntityKey='602' Url='http://localhost:8088/hooks/ok' APIAccessToken='tok' UserToken='ut' CompanyKey='7' ApiHookKey='32'/>" &
            "<row Action='U' Attempts='0' Entity='tDiary' EntityKey='603' Url='http://localhost:8088/hooks/ok' APIAccessToken='tok' UserToken='ut' CompanyKey='7' ApiHookKey='33'/>" &
            "<row Action='U' Attempts='0' Entity='tTodo' EntityKey='604' Url='http://localhost:8088/hooks/ok' APIAccessToken='tok' UserToken='ut' CompanyKey='7' ApiHookKey='34'/>")
        ' the todos answer; the conversation fetch gets no script entry (404); brain log 601 has been deleted (no row)
        Dim sHttp As String = <script>
                                  <reply method="GET" path="/api/beta1/todos"><body>{"data":{}}</body></reply>
                                  <reply method="POST" path="/hooks/refuse" status="500"><body>no</body></reply>
                                  <reply method="POST" path="/hooks/ok"><body>ok</body></reply>
                              </script>.ToString()
        Using h As New JobHarness(sSql, sHttp)
            h.Run(Support.Process.enService.ApiWebHooks)

            Assert.Equal({601, 602, 603, 604}, h.Calls("sptApiQueueArchive").Select(Function(r) CInt(r.Param("@EntityKey"))))
            Assert.Equal(77, CInt(Assert.Single(h.Calls("sptApiQueueUpdateAttempts")).Param("@EntityKey")))
        End Using
    End Sub
End Class

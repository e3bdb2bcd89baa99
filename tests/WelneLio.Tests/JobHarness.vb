''' <summary>
''' Runs one pass of a job as the start joins it: the site of TaskManagerConfig-Template.xml, pointed at the SQL Server
''' stand-in (and the HTTP stand-in), handed to a Process of the job, which Process.Testing() runs once.
''' </summary>
Public Class JobHarness
    Implements IDisposable

    Public ReadOnly Sql As SqlServerStandIn.Server
    Public Http As HttpStandIn.Server
    Public ReadOnly ConfigMgr As ConfigMgr
    Public ReadOnly Settings As Config
    ''' <summary>A fresh folder for the site's files (FilePath).</summary>
    Public ReadOnly Folder As String

    ''' <summary>
    ''' The code joins file names straight onto the application base, which xunit under Mono gives without its closing
    ''' slash, as Windows gives it; the slash is put back once.
    ''' </summary>
    Shared Sub New()
        Dim oSetup = CType(GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain), AppDomainSetup)
        If Not oSetup.ApplicationBase.EndsWith("/") Then oSetup.ApplicationBase &= "/"
    End Sub

    ''' <summary>sHttpScript: also start the HTTP stand-in on port 8088, and with bHttps on 443 and 80 for the fixed host names.</summary>
    Public Sub New(sSqlScript As String, Optional sHttpScript As String = Nothing, Optional bHttps As Boolean = False)
        Sql = New SqlServerStandIn.Server(0, sSqlScript)
        Sql.Start()
        If sHttpScript IsNot Nothing Then
            Http = New HttpStandIn.Server(sHttpScript, Nothing, If(bHttps, {8088, 80}, {8088}), If(bHttps, 443, 0), "/etc/httpstandin/server.pfx")
            Http.Start()
        End If
        ConfigMgr = New ConfigMgr(AppDomain.CurrentDomain.BaseDirectory)
        ConfigMgr.LoadConfig()
        Settings = ConfigMgr.GetSiteConfig(0)
        Settings.DBServer = "127.0.0.1," & Sql.Port
        Folder = Path.Combine(Path.GetTempPath(), "WelneLio.Tests", Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        Settings.FilePath = Folder
    End Sub

    ''' <summary>One pass of the job through Process.Testing(); returns the requests the stand-in received.</summary>
    Public Function Run(eService As Support.Process.enService) As List(Of SqlServerStandIn.Request)
        Dim oJob As New Support.Process(eService, 1)
        oJob.objSettings = Settings
        oJob.moConfigMgr = ConfigMgr
        oJob.Testing()
        Return Sql.Log
    End Function

    ''' <summary>The calls of one procedure (or batches holding the text), in order.</summary>
    Public Function Calls(sText As String) As List(Of SqlServerStandIn.Request)
        Return Sql.Log.Where(Function(r) r.Text.IndexOf(sText, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
    End Function

    ''' <summary>The files of the mails that the SMTP server on loopback (tests/servers.sh) received for sTo.</summary>
    Public Shared Function MailFiles(sTo As String) As List(Of String)
        Const SMTP_FOLDER As String = "/var/tmp/welnelio/smtp/new"
        If Not Directory.Exists(SMTP_FOLDER) Then Return New List(Of String)
        Return Directory.GetFiles(SMTP_FOLDER).Where(Function(f) File.ReadAllText(f).Contains(sTo)).ToList()
    End Function

    ''' <summary>
    ''' What EmailV2 asks while it builds a mail: the company's preferences, no SMTP server of its own (xCols: more
    ''' columns), and the keys of the mail's data and its short link.
    ''' </summary>
    Public Shared Function MailReplies(ParamArray xCols As XElement()) As XElement()
        Return {<reply proc="sptPreferenceGet">
                    <result>
                        <col name="SMTPServer" type="nvarchar(50)"/><col name="SSOURLPrefix" type="nvarchar(50)"/><col name="EmailFooter" type="nvarchar(50)"/>
                        <%= xCols %>
                        <row SMTPServer="" SSOURLPrefix="" EmailFooter=""/>
                    </result>
                </reply>,
                <reply proc="sptEmailDataInsert" return="55"/>,
                <reply proc="sptUrlInsert" return="901"/>}
    End Function

    ''' <summary>The HTTP stand-in's script: the web application's page of a mail (launch.aspx) is sHtml.</summary>
    Public Shared Function LaunchPage(sHtml As String) As String
        Return <script><reply method="GET" path="/platinum/launch.aspx"><body><%= sHtml %></body></reply></script>.ToString()
    End Function

    ''' <summary>The result of spScheduleGetTasks holding the given task rows.</summary>
    Public Shared Function TaskResult(ParamArray xRows As XElement()) As XElement
        Dim sTaskCols As String() = {"TaskType", "TaskKey", "SubtaskCount", "SummaryTaskKey", "TaskName", "TaskID", "TaskConstraint",
            "ConstraintDayOfTheWeek", "Duration", "ConstraintDate", "ActStart", "ActComplete", "EventStart", "EventEnd", "WorkAnyDay",
            "ExcludeFromStatus", "PercComp", "PercCompSeparate", "MustFinishOnPredComplete", "ScheduleTask", "MoneyTask", "TrackBudget",
            "ProjectOrder", "DisplayOrder", "TaskLevel", "PlanStart", "PlanComplete", "BudgetTaskKey", "PredecessorsComplete",
            "RecurringFreq", "RecurringParentKey"}
        Return <result>
                   <%= From c In sTaskCols Select <col name=<%= c %> type=<%= If(c Like "*Start" OrElse c Like "*Complete" AndAlso c <> "PredecessorsComplete" OrElse c Like "*Date" OrElse c = "EventEnd", "datetime", If(c = "TaskName" OrElse c = "TaskID", "nvarchar(50)", "int")) %>/> %>
                   <%= xRows %>
               </result>
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sql.Stop()
        If Http IsNot Nothing Then Http.Stop()
    End Sub
End Class

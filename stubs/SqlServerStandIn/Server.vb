' Stand-in for SQL Server: a plain TDS 7.4 server on 127.0.0.1 for tests and tries, which Mono's
' System.Data.SqlClient talks to unchanged. It answers every stored procedure call (RPC) or SQL batch
' from a script of replies and logs every request with its parameters. Logins always succeed, there is
' no encryption, and nothing is stored: a reply gives only what its script entry says.
'
'   mono SqlServerStandIn.exe --port 14330 --script s.xml [--log calls.log]
'   (runs until killed)
'   In-process: Dim s As New SqlServerStandIn.Server(14330, sXml, "calls.log") : s.Start() ... s.Log ... s.Stop()
'   Connection string: server=127.0.0.1,14330;database=X;User ID=u;password=p
'
' Script format:
'   <script>
'     <reply proc="sptImportGetList" times="1" return="0">      proc: procedure name (any case, schema optional)
'       <when name="@SiteID" value="5"/>                       optional; no value attribute = NULL
'       <result>                                               any number of result sets, also without rows
'         <col name="ImportID" type="int"/>                    types: int bigint smallint tinyint bit decimal(p,s)
'         <col name="Name" type="nvarchar(50)"/>                 numeric money smallmoney float real datetime date
'         <row ImportID="1" Name="a"/>                           smalldatetime datetime2 uniqueidentifier nvarchar(n|max)
'         <row ImportID="2"/>                                    nchar ntext varchar(n|max) char text varbinary(n|max)
'       </result>                                                binary image xml (the last seven go out as their
'                                                                var/max forms); a missing attribute = NULL
'       <out name="@oIdentity" value="17"/>                    output parameter (no value = NULL; none = input value)
'     </reply>
'     <reply sql="update tImport set"/>                       sql: substring of the batch or sp_executesql text,
'   </script>                                                   ignoring case, whitespace and []
' Values are invariant culture: 12.50, 2024-01-31 13:45:00, 0x0A0B. times="N": used N times, then the next
' matching reply answers. return: RETURNSTATUS (default 0). Unmatched calls get
' no rows and return status 0, and are logged with "-- no match". SqlBulkCopy takes the target columns
' from the reply to "select * from [dbo].[table]" and each row it sends is logged as a BULK request.
' Log lines: KIND text name=value, ... with KIND one of LOGIN RPC SQL TRAN BULK ATTENTION.

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServerStandIn

Public Class Server
    Private mlPort As Integer
    Private msLogPath As String
    Private moListener As TcpListener
    Private mcolLog As New List(Of Request)
    Private mcolClients As New List(Of TcpClient)
    Private mlSpid As Integer = 50
    Private mlTransaction As Long = 0

    Friend ReadOnly Script As Script

    ''' <summary>lPort 0 takes a free port (see Port after Start). sLogPath Nothing: in memory only.</summary>
    Public Sub New(lPort As Integer, sScriptXml As String, Optional sLogPath As String = Nothing)
        mlPort = lPort
        Script = New Script(sScriptXml)
        msLogPath = sLogPath
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return mlPort
        End Get
    End Property

    ''' <summary>A copy of the requests so far, in order.</summary>
    Public ReadOnly Property Log As List(Of Request)
        Get
            SyncLock mcolLog
                Return New List(Of Request)(mcolLog)
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        moListener = New TcpListener(IPAddress.Loopback, mlPort)
        moListener.Start()
        mlPort = CType(moListener.LocalEndpoint, IPEndPoint).Port
        Dim t As New Thread(AddressOf Accept) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub [Stop]()
        moListener.Stop()
        SyncLock mcolClients
            For Each oClient In mcolClients
                oClient.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim oClient As TcpClient = moListener.AcceptTcpClient
                oClient.NoDelay = True
                SyncLock mcolClients
                    mcolClients.Add(oClient)
                End SyncLock
                Dim oConnection As New Connection(Me, oClient, Interlocked.Increment(mlSpid))
                Dim t As New Thread(AddressOf oConnection.Run) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Friend Sub Closed(oClient As TcpClient)
        SyncLock mcolClients
            mcolClients.Remove(oClient)
        End SyncLock
    End Sub

    Friend Function NextTransaction() As Long
        Return Interlocked.Increment(mlTransaction)
    End Function

    Friend Sub AddLog(req As Request)
        SyncLock mcolLog
            mcolLog.Add(req)
            If msLogPath IsNot Nothing Then File.AppendAllText(msLogPath, req.ToString & Environment.NewLine)
        End SyncLock
    End Sub

    ''' <summary>Faults of the stand-in itself go to stderr.</summary>
    Friend Sub Note(sMessage As String)
        Console.Error.WriteLine("SqlServerStandIn: " & sMessage)
    End Sub

    Public Shared Function Main(args As String()) As Integer
        Dim lPort As Integer = 14330
        Dim sScript As String = Nothing, sLog As String = Nothing
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : lPort = CInt(args(i + 1))
                Case "--script" : sScript = args(i + 1)
                Case "--log" : sLog = args(i + 1)
            End Select
        Next
        If sScript Is Nothing Then
            Console.Error.WriteLine("usage: SqlServerStandIn.exe --port 14330 --script s.xml [--log calls.log]")
            Return 2
        End If
        Dim oServer As New Server(lPort, File.ReadAllText(sScript), sLog)
        oServer.Start()
        Console.WriteLine("SqlServerStandIn listening on 127.0.0.1," & oServer.Port)
        Thread.Sleep(Timeout.Infinite)
        Return 0
    End Function
End Class

End Namespace

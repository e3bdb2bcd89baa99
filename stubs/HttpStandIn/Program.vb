' STAND-IN: command line of the scripted HTTP(S) stand-in (see Server.vb for the script format).
'   mono HttpStandIn.exe --port 8088 [--port 80 ...] [--https-port 443 --cert /etc/httpstandin/server.pfx]
'                        --script s.xml [--log http.log]
' Runs until killed.
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim ports As New List(Of Integer)
        Dim httpsPort As Integer = 0
        Dim sCert As String = "", sScript As String = "", sLog As String = ""
        For i = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : ports.Add(CInt(args(i + 1)))
                Case "--https-port" : httpsPort = CInt(args(i + 1))
                Case "--cert" : sCert = args(i + 1)
                Case "--script" : sScript = args(i + 1)
                Case "--log" : sLog = args(i + 1)
            End Select
        Next
        Dim server As New Server(sScript, sLog, ports, httpsPort, sCert)
        server.Start()
        Console.WriteLine("HttpStandIn listening on 127.0.0.1, http " & String.Join(",", ports) & If(httpsPort > 0, ", https " & httpsPort, ""))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

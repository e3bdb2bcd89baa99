' STAND-IN: a plain scripted HTTP(S) server that takes the place of the product's web application
' (Config.WebPublicSiteAddress) and of the outside APIs the jobs call (api.e2ma.net, production.plaid.com,
' rest.avatax.com, login.microsoftonline.com, oauth2.googleapis.com, upload.box.com, the vendor admin sites, ...).
' It is not any of those services: it answers from a script and logs what it was sent.
'
' Script format:
'   <script>
'     <reply method="GET" path="/sitetest.aspx">
'       <body>Working</body>
'     </reply>
'     <reply method="POST" host="api.e2ma.net" path="/123/members/*" times="1" status="401">
'       <header name="WWW-Authenticate">Basic realm="emma"</header>
'     </reply>
'     <reply method="POST" host="api.e2ma.net" path="/123/members/*" query="x=1" bodyContains="email">
'       <header name="Content-Type">application/json</header>
'       <body><![CDATA[{"member_id": 1}]]></body>
'     </reply>
'   </script>
' Every attribute may be left out; one that is left out matches anything. All compare without case.
'   method        the request method.
'   host          the Host header without its port.
'   path          the path without the query; a trailing * matches any rest.
'   query         text the query string (after "?") must hold.
'   bodyContains  text the request body must hold.
'   times         answers this many times, then gives way to the next entry that matches.
'   status        the reply status (200 if left out).
'   forward       a base URL (e.g. http://127.0.0.1:5232): the request is passed on to it with its method, path,
'                 query, headers and body, and its reply (status, Content-Type, body) is the answer; this puts a
'                 real server behind a fixed host name (the CalDAV host the calendar sync calls -> radicale).
' <header name="...">value</header> adds a reply header (any number); <body> is the reply body (UTF-8).
' The first entry that matches and is not used up answers. A request no entry matches gets 404 and is marked
' UNMATCHED in the log. The licence server (a POST to admin.vendor.example/services.aspx whose body holds
' ValidateSubscription, sent by ConfigMgr.ValidateRegistration) is always refused, whatever the script says.
' Every reply closes its connection.
Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Linq

''' <summary>One request as the stand-in received it, with the status it answered.</summary>
Public Class LoggedRequest
    Public Number As Integer
    Public Method As String
    ''' <summary>Scheme, Host header, path and query, e.g. https://api.e2ma.net/123/members?x=1</summary>
    Public Url As String
    Public Host As String
    Public Path As String
    Public Query As String
    Public Headers As New NameValueCollection
    Public Body As String
    Public Status As Integer
    ''' <summary>False when no script entry matched (the reply was 404).</summary>
    Public Matched As Boolean
End Class

''' <summary>One reply of the script.</summary>
Friend Class Entry
    Public Method, Host, Path, Query, BodyContains, Body, Forward As String
    Public Times As Integer = -1
    Public Used As Integer
    Public Status As Integer = 200
    Public Headers As New List(Of KeyValuePair(Of String, String))

    Public Function Matches(r As LoggedRequest) As Boolean
        If Times >= 0 AndAlso Used >= Times Then Return False
        If Method IsNot Nothing AndAlso String.Compare(Method, r.Method, True) <> 0 Then Return False
        If Host IsNot Nothing AndAlso String.Compare(Host, r.Host, True) <> 0 Then Return False
        If Path IsNot Nothing Then
            If Path.EndsWith("*") Then
                If Not r.Path.StartsWith(Path.TrimEnd("*"c), StringComparison.OrdinalIgnoreCase) Then Return False
            ElseIf String.Compare(Path, r.Path, True) <> 0 Then
                Return False
            End If
        End If
        If Query IsNot Nothing AndAlso r.Query.IndexOf(Query, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        If BodyContains IsNot Nothing AndAlso r.Body.IndexOf(BodyContains, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        Return True
    End Function
End Class

''' <summary>
''' The stand-in server. Listens on 127.0.0.1 only: plain HTTP on each of httpPorts, HTTPS on httpsPort
''' (0 = none) with the certificate in certPath (a .pfx without password, made by stubs/setup-hosts.sh).
''' </summary>
Public Class Server
    Private moEntries As New List(Of Entry)
    Private moLog As New List(Of LoggedRequest)
    Private moListeners As New List(Of TcpListener)
    Private moHttpPorts As Integer()
    Private mlHttpsPort As Integer
    Private moCert As X509Certificate2
    Private msLogPath As String
    Private moLogFile As StreamWriter

    ''' <param name="script">A script file's path, or the script's XML itself when it starts with "&lt;".</param>
    ''' <param name="logPath">The log file (appended to); "" for none.</param>
    Public Sub New(script As String, logPath As String, httpPorts As IEnumerable(Of Integer), Optional httpsPort As Integer = 0, Optional certPath As String = "")
        msLogPath = logPath
        moHttpPorts = httpPorts.ToArray()
        mlHttpsPort = httpsPort
        If httpsPort > 0 Then moCert = New X509Certificate2(certPath, "")
        Dim doc = If(script.TrimStart().StartsWith("<"), XDocument.Parse(script), XDocument.Load(script))
        For Each x In doc.Root.Elements("reply")
            Dim e As New Entry With {.Method = x.@method, .Host = x.@host, .Path = x.@path, .Query = x.@query, .BodyContains = x.@bodyContains, .Forward = x.@forward}
            If x.@times IsNot Nothing Then e.Times = CInt(x.@times)
            If x.@status IsNot Nothing Then e.Status = CInt(x.@status)
            For Each h In x.Elements("header")
                e.Headers.Add(New KeyValuePair(Of String, String)(h.@name, h.Value))
            Next
            e.Body = If(x.Element("body") Is Nothing, "", x.Element("body").Value)
            moEntries.Add(e)
        Next
    End Sub

    ''' <summary>A copy of the requests received so far, in order.</summary>
    Public ReadOnly Property Log As List(Of LoggedRequest)
        Get
            SyncLock moLog
                Return New List(Of LoggedRequest)(moLog)
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        If msLogPath <> "" Then moLogFile = New StreamWriter(msLogPath, True, New UTF8Encoding(False)) With {.AutoFlush = True}
        For Each port In moHttpPorts
            Listen(port, False)
        Next
        If mlHttpsPort > 0 Then Listen(mlHttpsPort, True)
    End Sub

    Public Sub [Stop]()
        For Each l In moListeners
            l.Stop()
        Next
        moListeners.Clear()
        SyncLock moLog
            If moLogFile IsNot Nothing Then moLogFile.Close()
            moLogFile = Nothing
        End SyncLock
    End Sub

    Private Sub Listen(port As Integer, https As Boolean)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        moListeners.Add(listener)
        Dim t As New Thread(Sub() Accept(listener, https)) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Accept(listener As TcpListener, https As Boolean)
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do ' stopped
            End Try
            Dim t As New Thread(Sub() Serve(client, https)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>Reads one HTTP/1.1 request from the connection, answers it and closes the connection.</summary>
    Private Sub Serve(client As TcpClient, https As Boolean)
        Try
            Using client
                Dim s As Stream = client.GetStream()
                If https Then
                    Dim ssl As New SslStream(s, False)
                    ssl.AuthenticateAsServer(moCert, False, SslProtocols.Tls12 Or SslProtocols.Tls, False)
                    s = ssl
                End If
                Dim sRequestLine = ReadLine(s)
                If String.IsNullOrEmpty(sRequestLine) Then Return
                Dim parts = sRequestLine.Split(" "c)
                Dim r As New LoggedRequest With {.Method = parts(0)}
                Do
                    Dim sLine = ReadLine(s)
                    If String.IsNullOrEmpty(sLine) Then Exit Do
                    Dim i = sLine.IndexOf(":"c)
                    r.Headers.Add(sLine.Substring(0, i).Trim(), sLine.Substring(i + 1).Trim())
                Loop
                Dim sTarget = parts(1)
                Dim q = sTarget.IndexOf("?"c)
                r.Path = If(q < 0, sTarget, sTarget.Substring(0, q))
                r.Query = If(q < 0, "", sTarget.Substring(q + 1))
                r.Host = If(r.Headers("Host"), "").Split(":"c)(0)
                r.Url = If(https, "https://", "http://") & r.Headers("Host") & sTarget
                If String.Compare(r.Headers("Expect"), "100-continue", True) = 0 Then Write(s, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                r.Body = Encoding.UTF8.GetString(New BinaryReader(s).ReadBytes(CInt(If(r.Headers("Content-Length"), "0"))))

                Dim e = Answer(r)
                Dim sb As New StringBuilder
                sb.Append("HTTP/1.1 " & e.Status & " " & CType(e.Status, HttpStatusCode).ToString() & vbCrLf)
                For Each h In e.Headers
                    sb.Append(h.Key & ": " & h.Value & vbCrLf)
                Next
                Dim body = Encoding.UTF8.GetBytes(e.Body)
                sb.Append("Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Write(s, sb.ToString())
                s.Write(body, 0, body.Length)
                s.Flush()
                s.Close()
            End Using
        Catch ex As Exception
            WriteLog("! connection failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Finds the reply (a forward entry's is the target's answer) and logs the request with it.</summary>
    Private Function Answer(r As LoggedRequest) As Entry
        Dim e As Entry = Nothing
        Dim sNote As String = ""
        If String.Compare(r.Host, "admin.vendor.example", True) = 0 AndAlso String.Compare(r.Path, "/services.aspx", True) = 0 AndAlso r.Body.Contains("ValidateSubscription") Then
            e = New Entry With {.Body = "<Response><Error>Subscription refused by the licence-server stand-in.</Error></Response>"}
            e.Headers.Add(New KeyValuePair(Of String, String)("Content-Type", "text/xml"))
            sNote = "LICENCE REFUSED"
        Else
            SyncLock moEntries
                For i = 0 To moEntries.Count - 1
                    If moEntries(i).Matches(r) Then
                        e = moEntries(i)
                        e.Used += 1
                        sNote = "entry " & (i + 1)
                        Exit For
                    End If
                Next
            End SyncLock
            If e Is Nothing Then
                e = New Entry With {.Status = 404, .Body = "No script entry matches this request."}
                sNote = "UNMATCHED"
            End If
            If e.Forward IsNot Nothing Then e = Pass(e.Forward & r.Path & If(r.Query <> "", "?" & r.Query, ""), r)
        End If
        r.Status = e.Status
        r.Matched = (sNote <> "UNMATCHED")

        Dim sb As New StringBuilder
        SyncLock moLog
            moLog.Add(r)
            r.Number = moLog.Count
        End SyncLock
        sb.AppendLine("#" & r.Number & " " & Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & r.Method & " " & r.Url)
        For Each k As String In r.Headers.Keys
            sb.AppendLine(k & ": " & r.Headers(k))
        Next
        sb.AppendLine()
        If r.Body <> "" Then sb.AppendLine(r.Body)
        sb.Append("=> " & e.Status & " (" & sNote & ")")
        WriteLog(sb.ToString())
        Return e
    End Function

    ''' <summary>Sends the request on to sUrl and gives back that server's reply as an entry.</summary>
    Private Shared Function Pass(sUrl As String, r As LoggedRequest) As Entry
        Dim request = CType(WebRequest.Create(sUrl), HttpWebRequest)
        request.Method = r.Method
        For Each k As String In r.Headers.Keys
            Select Case k.ToLower()
                Case "host", "connection", "content-length", "expect", "transfer-encoding"
                Case "content-type" : request.ContentType = r.Headers(k)
                Case Else : request.Headers(k) = r.Headers(k)
            End Select
        Next
        If r.Body <> "" Then
            Dim data = Encoding.UTF8.GetBytes(r.Body)
            Using rs = request.GetRequestStream()
                rs.Write(data, 0, data.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            Dim e As New Entry With {.Status = CInt(response.StatusCode)}
            If response.ContentType <> "" Then e.Headers.Add(New KeyValuePair(Of String, String)("Content-Type", response.ContentType))
            Using sr As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                e.Body = sr.ReadToEnd()
            End Using
            Return e
        End Using
    End Function

    Private Sub WriteLog(sText As String)
        SyncLock moLog
            If moLogFile IsNot Nothing Then
                moLogFile.WriteLine(sText)
                moLogFile.WriteLine("----")
            End If
        End SyncLock
    End Sub

    Private Shared Function ReadLine(s As Stream) As String
        Dim bytes As New List(Of Byte)
        Do
            Dim b = s.ReadByte()
            If b < 0 Then
                If bytes.Count = 0 Then Return Nothing
                Exit Do
            End If
            If b = 10 Then Exit Do
            If b <> 13 Then bytes.Add(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray())
    End Function

    Private Shared Sub Write(s As Stream, sText As String)
        Dim b = Encoding.ASCII.GetBytes(sText)
        s.Write(b, 0, b.Length)
    End Sub
End Class

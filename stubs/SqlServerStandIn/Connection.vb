' Stand-in for SQL Server: one client connection, answering TDS requests from the script.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

Friend Class Connection
    Private Const DONE_MORE As Integer = &H1, DONE_ERROR As Integer = &H2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20
    Private Const CMD_SELECT As Integer = &HC1

    Private moServer As Server
    Private moClient As TcpClient
    Private moStream As NetworkStream
    Private mlSpid As Integer
    Private mlPacketSize As Integer = 4096
    Private mlTran As Long
    Private msBulkTable As String = ""
    Private mbyType As Byte
    Private mbyStatus As Byte

    Public Sub New(oServer As Server, oClient As TcpClient, lSpid As Integer)
        moServer = oServer
        moClient = oClient
        moStream = oClient.GetStream
        mlSpid = lSpid
    End Sub

    Public Sub Run()
        Try
            Do
                Dim bMessage As Byte() = ReadMessage()
                If bMessage Is Nothing Then Exit Do
                If (mbyStatus And &H2) <> 0 Then Continue Do
                Try
                    If (mbyStatus And &H8) <> 0 Then mlTran = 0
                    Select Case mbyType
                        Case 18 : Prelogin()
                        Case 16 : Login(bMessage)
                        Case 1 : Batch(bMessage)
                        Case 3 : Rpc(bMessage)
                        Case 14 : TransactionRequest(bMessage)
                        Case 7 : BulkLoad(bMessage)
                        Case 6
                            moServer.AddLog(New Request("ATTENTION", ""))
                            Dim w As New TdsWriter
                            w.Done(&HFD, DONE_ATTN, 0, 0)
                            Send(w)
                    End Select
                Catch ex As Exception When mbyType <> 18 AndAlso mbyType <> 16 AndAlso Not TypeOf ex Is IOException
                    moServer.Note("request failed: " & ex.ToString)
                    Dim w As New TdsWriter
                    w.Error("SqlServerStandIn: " & ex.Message)
                    w.Done(&HFD, DONE_ERROR, 0, 0)
                    Send(w)
                End Try
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException AndAlso Not TypeOf ex Is ObjectDisposedException Then moServer.Note("connection failed: " & ex.ToString)
        Finally
            moClient.Close()
            moServer.Closed(moClient)
        End Try
    End Sub

    ''' <summary>The payload of the next message (its packets joined); Nothing when the client has gone.</summary>
    Private Function ReadMessage() As Byte()
        Dim ms As New MemoryStream
        Dim oReader As New BinaryReader(moStream)
        Dim bFirst As Boolean = True
        Do
            Dim bHeader As Byte() = oReader.ReadBytes(8)
            If bHeader.Length < 8 Then Return Nothing
            If bFirst Then mbyType = bHeader(0) : mbyStatus = bHeader(1) : bFirst = False
            Dim lLen As Integer = bHeader(2) * 256 + bHeader(3) - 8
            Dim bBody As Byte() = oReader.ReadBytes(lLen)
            If bBody.Length < lLen Then Return Nothing
            ms.Write(bBody, 0, bBody.Length)
            If (bHeader(1) And &H1) <> 0 Then Return ms.ToArray
        Loop
    End Function

    ''' <summary>Sends a token stream as tabular-result packets of the agreed size.</summary>
    Private Sub Send(w As TdsWriter)
        Dim bData As Byte() = w.ToArray
        Dim lAt As Integer = 0, lPacket As Integer = 1
        Do
            Dim lLen As Integer = Math.Min(mlPacketSize - 8, bData.Length - lAt)
            Dim bLast As Boolean = lAt + lLen >= bData.Length
            Dim bPacket(lLen + 7) As Byte
            bPacket(0) = 4
            bPacket(1) = If(bLast, CByte(1), CByte(0))
            bPacket(2) = CByte((lLen + 8) >> 8) : bPacket(3) = CByte((lLen + 8) And 255)
            bPacket(4) = CByte(mlSpid >> 8) : bPacket(5) = CByte(mlSpid And 255)
            bPacket(6) = CByte(lPacket And 255)
            Array.Copy(bData, lAt, bPacket, 8, lLen)
            moStream.Write(bPacket, 0, bPacket.Length)
            lAt += lLen : lPacket += 1
            If bLast Then Exit Do
        Loop
    End Sub

    Private Sub Prelogin()
        ' VERSION 15.0.2000, ENCRYPTION not supported, INSTOPT, THREADID, MARS off.
        Dim w As New TdsWriter
        Dim lData As Integer = 26
        For Each opt In {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 0}, New Integer() {4, 1}}
            w.B(CByte(opt(0)))
            w.B(0) : w.B(CByte(lData))
            w.B(0) : w.B(CByte(opt(1)))
            lData += opt(1)
        Next
        w.B(&HFF)
        w.Bytes({15, 0, 7, &HD0, 0, 0})
        w.B(2) : w.B(0) : w.B(0)
        Send(w)
    End Sub

    Private Sub Login(b As Byte())
        Dim lRequested As Integer = BitConverter.ToInt32(b, 8)
        Dim sUser As String = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 40), BitConverter.ToUInt16(b, 42) * 2)
        Dim sDatabase As String = Encoding.Unicode.GetString(b, BitConverter.ToUInt16(b, 68), BitConverter.ToUInt16(b, 70) * 2)
        ' An empty database name falls back to master, where a real server would use the login's
        ' default database, and an unknown database name is never refused here.
        If sDatabase = "" Then sDatabase = "master"
        Dim req As New Request("LOGIN", sDatabase)
        req.Params.Add(New KeyValuePair(Of String, Object)("user", sUser))
        moServer.AddLog(req)

        Dim w As New TdsWriter
        w.EnvChange(1, sDatabase, "master")
        w.EnvChange(7, TdsCol.DefaultCollation, New Byte() {})
        Dim wAck As New TdsWriter
        wAck.B(1)
        wAck.Bytes({&H74, 0, 0, 4})
        wAck.BVarChar("Microsoft SQL Server")
        wAck.Bytes({15, 0, 7, &HD0})
        Dim bAck As Byte() = wAck.ToArray
        w.B(&HAD) : w.U16(bAck.Length) : w.Bytes(bAck)
        If (b(27) And &H10) <> 0 Then w.B(&HAE) : w.B(&HFF)
        If lRequested >= 512 AndAlso lRequested <= 32767 Then w.EnvChange(4, CStr(lRequested), CStr(mlPacketSize))
        w.Done(&HFD, 0, 0, 0)
        Send(w)
        If lRequested >= 512 AndAlso lRequested <= 32767 Then mlPacketSize = lRequested
    End Sub

    Private Sub Batch(b As Byte())
        Dim r As New TdsReader(b)
        r.SkipAllHeaders()
        Dim sSql As String = r.Ucs2((b.Length - r.Pos) \ 2)
        Dim w As New TdsWriter
        Dim mBulk As Match = Regex.Match(sSql, "^\s*insert\s+bulk\s+(.+?)\s*\(", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim mMeta As Match = Regex.Match(sSql, "select\s+\*\s+from\s+(.+?)\s+SET\s+FMTONLY\s+OFF.*sp_tablecollations_100", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim req As New Request("SQL", sSql)
        If mBulk.Success Then
            msBulkTable = mBulk.Groups(1).Value
            moServer.AddLog(req)
        ElseIf mMeta.Success Then
            ' SqlBulkCopy asks for @@trancount, the table's columns (FMTONLY) and their collations.
            ' The columns come from the reply to "select * from <table>".
            Dim sTable As String = mMeta.Groups(1).Value
            Dim rep As Reply = If(moServer.Script.Find(False, "select * from " & sTable, req.Params, False), moServer.Script.Find(False, "select * from " & sTable.Split("."c).Last, req.Params, False))
            req.Matched = rep IsNot Nothing AndAlso rep.Results.Count > 0
            moServer.AddLog(req)
            Dim rsCount As New ResultSet
            rsCount.Cols.Add(TdsCol.FromScript("", "int"))
            ' @@trancount can only be 0 or 1 because just one transaction number is kept, unlike a
            ' real server, which counts nested BEGIN TRANSACTIONs.
            rsCount.Rows.Add({If(mlTran <> 0, 1, 0)})
            Dim rsCols As New ResultSet
            Dim rsCollations As New ResultSet
            For Each sCol In {"colid:int", "name:nvarchar(128)", "tds_collation_100:varbinary(5)", "collation_100:nvarchar(128)"}
                rsCollations.Cols.Add(TdsCol.FromScript(sCol.Split(":"c)(0), sCol.Split(":"c)(1)))
            Next
            If req.Matched Then
                rsCols.Cols = rep.Results(0).Cols
                For i As Integer = 0 To rsCols.Cols.Count - 1
                    Dim c As TdsCol = rsCols.Cols(i)
                    Dim oCollation As Object = If(c.Collation Is Nothing, DBNull.Value, CObj(c.Collation))
                    ' Every column that has a collation is reported as
                    ' SQL_Latin1_General_CP1_CI_AS whatever its collation bytes, whereas a real
                    ' sp_tablecollations_100 gives each column's own collation name.
                    Dim oName As Object = If(c.Collation Is Nothing, DBNull.Value, CObj("SQL_Latin1_General_CP1_CI_AS"))
                    rsCollations.Rows.Add({i + 1, c.Name, oCollation, oName})
                Next
            End If
            WriteResults(w, New Reply With {.Results = New List(Of ResultSet) From {rsCount, rsCols, rsCollations}}, &HFD)
        Else
            ' The SQL text is never parsed or executed, so an unmatched batch still ends in a
            ' plain DONE without any error token.
            Dim rep As Reply = moServer.Script.Find(False, sSql, req.Params, True)
            req.Matched = rep IsNot Nothing
            moServer.AddLog(req)
            If rep IsNot Nothing Then WriteResults(w, rep, &HFD)
        End If
        w.Done(&HFD, 0, 0, 0)
        Send(w)
    End Sub

    ''' <summary>Result sets, each ended by a DONE or DONEINPROC with its row count.</summary>
    Private Sub WriteResults(w As TdsWriter, rep As Reply, bDone As Byte)
        For Each rs In rep.Results
            If rs.Cols.Count = 0 Then Continue For
            w.B(&H81)
            w.U16(rs.Cols.Count)
            For Each c In rs.Cols
                w.I32(0)
                w.U16(&H9)
                c.WriteTypeInfo(w)
                w.BVarChar(c.Name)
            Next
            For Each oRow In rs.Rows
                w.B(&HD1)
                For i As Integer = 0 To rs.Cols.Count - 1
                    rs.Cols(i).WriteValue(w, oRow(i))
                Next
            Next
            w.Done(bDone, DONE_MORE Or DONE_COUNT, CMD_SELECT, rs.Rows.Count)
        Next
    End Sub

    Private Class RpcParam
        Public Name As String
        Public Status As Byte
        Public Col As TdsCol
        Public Value As Object
    End Class

    Private Sub Rpc(b As Byte())
        Dim r As New TdsReader(b)
        r.SkipAllHeaders()
        Dim w As New TdsWriter
        Do While Not r.AtEnd
            Dim lNameLen As Integer = r.U16()
            Dim sProc As String
            If lNameLen = &HFFFF Then
                Dim lId As Integer = r.U16()
                ' Only procedure ID 10 gets its real name, and other built-in IDs such as
                ' sp_prepare or sp_execute are not run but looked up in the script as "sp_proc"
                ' followed by the number.
                sProc = If(lId = 10, "sp_executesql", "sp_proc" & lId)
            Else
                sProc = r.Ucs2(lNameLen)
            End If
            r.U16()
            Dim colParams As New List(Of RpcParam)
            Do While Not r.AtEnd
                If r.Data(r.Pos) = &HFF OrElse r.Data(r.Pos) = &HFE OrElse r.Data(r.Pos) = &H80 Then r.Pos += 1 : Exit Do
                Dim p As New RpcParam
                p.Name = r.BVarChar()
                p.Status = r.B()
                p.Col = TdsCol.Read(r, False)
                p.Value = p.Col.ReadValue(r, False)
                colParams.Add(p)
            Loop
            ' sp_executesql carries the statement and the parameter declarations first.
            Dim bExecuteSql As Boolean = sProc = "sp_executesql" AndAlso colParams.Count > 0
            Dim lFirst As Integer = If(bExecuteSql, Math.Min(2, colParams.Count), 0)
            Dim req As New Request(If(bExecuteSql, "SQL", "RPC"), If(bExecuteSql, CStr(colParams(0).Value), sProc))
            For i As Integer = lFirst To colParams.Count - 1
                req.Params.Add(New KeyValuePair(Of String, Object)(colParams(i).Name, colParams(i).Value))
            Next
            Dim rep As Reply = moServer.Script.Find(Not bExecuteSql, req.Text, req.Params, True)
            req.Matched = rep IsNot Nothing
            moServer.AddLog(req)
            If rep IsNot Nothing Then WriteResults(w, rep, &HFF)
            w.B(&H79)
            w.I32(If(rep Is Nothing, 0, rep.ReturnStatus))
            For i As Integer = lFirst To colParams.Count - 1
                Dim p As RpcParam = colParams(i)
                If (p.Status And 1) = 0 Then Continue For
                Dim oValue As Object = Script.OutValue(rep, p.Name, p.Col)
                w.B(&HAC)
                w.U16(i)
                w.BVarChar(p.Name)
                w.B(1)
                w.I32(0)
                w.U16(&H1)
                p.Col.WriteTypeInfo(w)
                p.Col.WriteValue(w, If(oValue, p.Value))
            Next
            w.Done(&HFE, If(r.AtEnd, 0, DONE_MORE), 0, 0)
        Loop
        Send(w)
    End Sub

    Private Sub TransactionRequest(b As Byte())
        Dim r As New TdsReader(b)
        r.SkipAllHeaders()
        Dim w As New TdsWriter
        ' Only begin, commit and rollback have an effect, and any other request type, such as a
        ' save point, gets a bare DONE. Commit or rollback always clears the single transaction,
        ' with no nesting as a real server keeps.
        Select Case r.U16()
            Case 5
                moServer.AddLog(New Request("TRAN", "begin"))
                mlTran = moServer.NextTransaction
                w.EnvChange(8, BitConverter.GetBytes(mlTran), New Byte() {})
            Case 7
                moServer.AddLog(New Request("TRAN", "commit"))
                w.EnvChange(9, New Byte() {}, BitConverter.GetBytes(mlTran))
                mlTran = 0
            Case 8
                moServer.AddLog(New Request("TRAN", "rollback"))
                w.EnvChange(10, New Byte() {}, BitConverter.GetBytes(mlTran))
                mlTran = 0
        End Select
        w.Done(&HFD, 0, 0, 0)
        Send(w)
    End Sub

    ''' <summary>BULK LOAD: COLMETADATA, ROWs, DONE. Each row is logged as a BULK request of the table.</summary>
    Private Sub BulkLoad(b As Byte())
        Dim r As New TdsReader(b)
        Dim colCols As New List(Of TdsCol)
        Dim lRows As Integer = 0
        Do While Not r.AtEnd
            ' Bulk rows are never stored or checked against the target table's types or
            ' constraints, as a real bulk insert would do.
            Select Case r.B()
                Case &H81
                    Dim lCount As Integer = r.U16()
                    If lCount = &HFFFF Then lCount = 0
                    For i As Integer = 1 To lCount
                        r.I32() : r.U16()
                        Dim c As TdsCol = TdsCol.Read(r, True)
                        c.Name = r.BVarChar()
                        colCols.Add(c)
                    Next
                Case &HD1
                    Dim req As New Request("BULK", msBulkTable)
                    For Each c In colCols
                        req.Params.Add(New KeyValuePair(Of String, Object)(c.Name, c.ReadValue(r, True)))
                    Next
                    moServer.AddLog(req)
                    lRows += 1
                Case Else
                    Exit Do
            End Select
        Loop
        Dim w As New TdsWriter
        w.Done(&HFD, DONE_COUNT, 0, lRows)
        Send(w)
    End Sub
End Class

End Namespace

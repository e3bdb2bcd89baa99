' Stand-in for SQL Server: the script of replies (format in Server.vb) and the log of requests.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace SqlServerStandIn

''' <summary>One logged request: Kind is LOGIN, RPC, SQL, TRAN, BULK or ATTENTION.</summary>
Public Class Request
    Public Kind As String
    ''' <summary>Procedure name, SQL text, transaction verb or bulk table.</summary>
    Public Text As String
    ''' <summary>Parameter (or bulk column) names with their values; DBNull for NULL.</summary>
    Public Params As New List(Of KeyValuePair(Of String, Object))
    Public Matched As Boolean = True

    Public Sub New(sKind As String, sText As String)
        Kind = sKind
        Text = sText
    End Sub
    ''' <summary>A parameter's value by name ("@" optional, any case); Nothing when absent.</summary>
    Public Function Param(sName As String) As Object
        For Each kv In Params
            If String.Equals(kv.Key.TrimStart("@"c), sName.TrimStart("@"c), StringComparison.OrdinalIgnoreCase) Then Return kv.Value
        Next
        Return Nothing
    End Function
    Public Overrides Function ToString() As String
        Dim sLine As String = (Kind & " " & Regex.Replace(Text, "\s+", " ")).Trim
        If Params.Count > 0 Then sLine &= " " & String.Join(", ", Params.Select(Function(kv) kv.Key & "=" & Format(kv.Value, True)))
        If Not Matched Then sLine &= "   -- no match"
        Return sLine
    End Function

    ''' <summary>A value as the log writes it: NULL, numbers, 'text', 'yyyy-MM-dd HH:mm:ss.fff', 0x hex.</summary>
    Public Shared Function Format(v As Object, bQuote As Boolean) As String
        Dim sValue As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is DateTime Then
            sValue = CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        ElseIf TypeOf v Is String OrElse TypeOf v Is Guid OrElse TypeOf v Is DateTimeOffset OrElse TypeOf v Is TimeSpan Then
            sValue = Convert.ToString(v, CultureInfo.InvariantCulture)
        Else
            Return Convert.ToString(v, CultureInfo.InvariantCulture)
        End If
        Return If(bQuote, "'" & sValue.Replace("'", "''") & "'", sValue)
    End Function
End Class

''' <summary>One result set of a reply.</summary>
Friend Class ResultSet
    Public Cols As New List(Of TdsCol)
    Public Rows As New List(Of Object())
End Class

''' <summary>One &lt;reply&gt; of the script.</summary>
Friend Class Reply
    Public Proc As String
    Public Sql As String
    Public Times As Integer = -1
    Public Used As Integer
    Public ReturnStatus As Integer
    Public Whens As New List(Of KeyValuePair(Of String, String))
    Public Outs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Results As New List(Of ResultSet)
End Class

''' <summary>The replies of a script, matched in file order.</summary>
Public Class Script
    Private mcolReplies As New List(Of Reply)

    Public Sub New(sXml As String)
        For Each x As XElement In XDocument.Parse(sXml).Root.Elements("reply")
            Dim rep As New Reply
            rep.Proc = CStr(x.Attribute("proc"))
            rep.Sql = CStr(x.Attribute("sql"))
            If x.Attribute("times") IsNot Nothing Then rep.Times = CInt(x.Attribute("times").Value)
            If x.Attribute("return") IsNot Nothing Then rep.ReturnStatus = CInt(x.Attribute("return").Value)
            For Each xWhen In x.Elements("when")
                rep.Whens.Add(New KeyValuePair(Of String, String)(xWhen.Attribute("name").Value.TrimStart("@"c), CStr(xWhen.Attribute("value"))))
            Next
            For Each xOut In x.Elements("out")
                rep.Outs(xOut.Attribute("name").Value.TrimStart("@"c)) = CStr(xOut.Attribute("value"))
            Next
            For Each xResult In x.Elements("result")
                Dim rs As New ResultSet
                For Each xCol In xResult.Elements("col")
                    rs.Cols.Add(TdsCol.FromScript(If(CStr(xCol.Attribute("name")), ""), xCol.Attribute("type").Value))
                Next
                For Each xRow In xResult.Elements("row")
                    rs.Rows.Add(rs.Cols.Select(Function(c) c.ToValue(CStr(xRow.Attribute(c.Name)))).ToArray)
                Next
                rep.Results.Add(rs)
            Next
            mcolReplies.Add(rep)
        Next
    End Sub

    ''' <summary>
    ''' The first reply not used up that matches a procedure (bProc) or SQL text and the parameters;
    ''' Nothing when none does. bCount counts the use against times="N".
    ''' </summary>
    Friend Function Find(bProc As Boolean, sText As String, colParams As List(Of KeyValuePair(Of String, Object)), bCount As Boolean) As Reply
        SyncLock mcolReplies
            For Each rep In mcolReplies
                If rep.Times >= 0 AndAlso rep.Used >= rep.Times Then Continue For
                If Not TextMatches(rep, bProc, sText) Then Continue For
                If Not rep.Whens.All(Function(w) colParams.Any(Function(p) String.Equals(p.Key.TrimStart("@"c), w.Key, StringComparison.OrdinalIgnoreCase) AndAlso ValueMatches(p.Value, w.Value))) Then Continue For
                If bCount Then rep.Used += 1
                Return rep
            Next
        End SyncLock
        Return Nothing
    End Function

    Private Shared Function TextMatches(rep As Reply, bProc As Boolean, sText As String) As Boolean
        Dim sPattern As String = If(bProc, rep.Proc, rep.Sql)
        If sPattern Is Nothing Then Return False
        If bProc Then Return String.Equals(ProcName(sText), ProcName(sPattern), StringComparison.OrdinalIgnoreCase)
        Return Squash(sText).Contains(Squash(sPattern))
    End Function

    ''' <summary>The name without schema and brackets: "[dbo].[spX]" gives "spX".</summary>
    Private Shared Function ProcName(s As String) As String
        Return s.Split("."c).Last.Trim("["c, "]"c, " "c)
    End Function
    Private Shared Function Squash(s As String) As String
        Return Regex.Replace(s, "[\s\[\]]+", "").ToLowerInvariant
    End Function

    Private Shared Function ValueMatches(v As Object, s As String) As Boolean
        If s Is Nothing OrElse v Is Nothing OrElse IsDBNull(v) Then Return s Is Nothing AndAlso (v Is Nothing OrElse IsDBNull(v))
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        Dim dDate As DateTime, dNumber As Decimal
        If TypeOf v Is DateTime AndAlso DateTime.TryParse(s, ci, DateTimeStyles.None, dDate) Then Return CDate(v) = dDate
        If TypeOf v Is Boolean Then Return CBool(v) = (s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase))
        If (TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte) AndAlso Decimal.TryParse(s, NumberStyles.Float, ci, dNumber) Then
            Return Convert.ToDecimal(v) = dNumber
        End If
        Return String.Equals(Request.Format(v, False), s, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The output value a reply gives a parameter: Nothing when it gives none, DBNull for NULL.</summary>
    Friend Shared Function OutValue(rep As Reply, sName As String, col As TdsCol) As Object
        If rep Is Nothing OrElse Not rep.Outs.ContainsKey(sName.TrimStart("@"c)) Then Return Nothing
        Return col.ToValue(rep.Outs(sName.TrimStart("@"c)))
    End Function
End Class

End Namespace

' Stand-in for SQL Server: TDS 7.4 byte reading and writing, and the typed values of columns and parameters.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SqlServerStandIn

''' <summary>Reads little-endian TDS data from one request.</summary>
Friend Class TdsReader
    Public Data As Byte()
    Public Pos As Integer
    Public Sub New(bData As Byte())
        Data = bData
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function B() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function Bytes(lCount As Integer) As Byte()
        Dim bOut(lCount - 1) As Byte
        Array.Copy(Data, Pos, bOut, 0, lCount)
        Pos += lCount
        Return bOut
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function I64() As Long
        Pos += 8
        Return BitConverter.ToInt64(Data, Pos - 8)
    End Function
    Public Function Ucs2(lChars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(lChars * 2))
    End Function
    Public Function BVarChar() As String
        Return Ucs2(B())
    End Function
    Public Function UsVarChar() As String
        Return Ucs2(U16())
    End Function
    ''' <summary>Skips ALL_HEADERS at the start of a batch, RPC or transaction request.</summary>
    Public Sub SkipAllHeaders()
        Pos += BitConverter.ToInt32(Data, Pos)
    End Sub
    ''' <summary>Partially length-prefixed (MAX) data; Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        Dim lTotal As Long = I64()
        If lTotal = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim lChunk As Integer = I32()
            If lChunk = 0 Then Exit Do
            ms.Write(Data, Pos, lChunk)
            Pos += lChunk
        Loop
        Return ms.ToArray
    End Function
End Class

''' <summary>Writes a little-endian TDS token stream.</summary>
Friend Class TdsWriter
    Private moStream As New MemoryStream
    Public Sub B(bValue As Byte)
        moStream.WriteByte(bValue)
    End Sub
    Public Sub Bytes(bData As Byte())
        moStream.Write(bData, 0, bData.Length)
    End Sub
    Public Sub U16(lValue As Integer)
        Bytes(BitConverter.GetBytes(CUShort(lValue)))
    End Sub
    Public Sub I32(lValue As Integer)
        Bytes(BitConverter.GetBytes(lValue))
    End Sub
    Public Sub I64(lValue As Long)
        Bytes(BitConverter.GetBytes(lValue))
    End Sub
    Public Sub BVarChar(sValue As String)
        B(CByte(sValue.Length))
        Bytes(Encoding.Unicode.GetBytes(sValue))
    End Sub
    Public Sub UsVarChar(sValue As String)
        U16(sValue.Length)
        Bytes(Encoding.Unicode.GetBytes(sValue))
    End Sub
    Public Sub BVarByte(bData As Byte())
        B(CByte(bData.Length))
        Bytes(bData)
    End Sub
    ''' <summary>DONE (0xFD), DONEPROC (0xFE) or DONEINPROC (0xFF).</summary>
    Public Sub Done(bToken As Byte, lStatus As Integer, lCurCmd As Integer, lCount As Long)
        B(bToken)
        U16(lStatus)
        U16(lCurCmd)
        I64(lCount)
    End Sub
    Public Sub EnvChange(bType As Byte, sNew As String, sOld As String)
        B(&HE3)
        U16(3 + 2 * (sNew.Length + sOld.Length))
        B(bType)
        BVarChar(sNew)
        BVarChar(sOld)
    End Sub
    Public Sub EnvChange(bType As Byte, bNew As Byte(), bOld As Byte())
        B(&HE3)
        U16(3 + bNew.Length + bOld.Length)
        B(bType)
        BVarByte(bNew)
        BVarByte(bOld)
    End Sub
    Public Sub [Error](sMessage As String)
        Dim w As New TdsWriter
        w.I32(50000)
        w.B(1)
        w.B(16)
        w.UsVarChar(sMessage)
        w.BVarChar("SqlServerStandIn")
        w.BVarChar("")
        w.I32(1)
        Dim bBody As Byte() = w.ToArray
        B(&HAA)
        U16(bBody.Length)
        Bytes(bBody)
    End Sub
    Public Function ToArray() As Byte()
        Return moStream.ToArray
    End Function
End Class

''' <summary>
''' The TYPE_INFO of a column or parameter: reads and writes it and values of that type.
''' </summary>
Friend Class TdsCol
    Public Name As String = ""
    Public Type As Byte
    Public MaxLen As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = Nothing

    ' SQL_Latin1_General_CP1_CI_AS, code page 1252.
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly moAnsi As Encoding = Encoding.GetEncoding(1252)
    Private Shared ReadOnly mdBase1900 As New DateTime(1900, 1, 1)

    Private ReadOnly Property IsPlp As Boolean
        Get
            Return MaxLen = &HFFFF AndAlso (Type = &HA5 OrElse Type = &HA7 OrElse Type = &HE7 OrElse Type = &HAD OrElse Type = &HAF OrElse Type = &HEF) OrElse Type = &HF1
        End Get
    End Property

    ''' <summary>A column declared in a script, e.g. "int", "nvarchar(50)", "varchar(max)", "decimal(18,2)".</summary>
    Public Shared Function FromScript(sName As String, sType As String) As TdsCol
        Dim c As New TdsCol With {.Name = sName}
        Dim m As Match = Regex.Match(sType.Trim.ToLowerInvariant, "^(\w+)\s*(?:\(\s*(\w+)\s*(?:,\s*(\d+)\s*)?\))?$")
        If Not m.Success Then Throw New FormatException("column type " & sType)
        Dim sArg As String = m.Groups(2).Value
        Dim lArg As Integer = If(sArg = "max", &HFFFF, If(sArg = "", -1, CInt(sArg)))
        Select Case m.Groups(1).Value
            Case "int" : c.Type = &H26 : c.MaxLen = 4
            Case "bigint" : c.Type = &H26 : c.MaxLen = 8
            Case "smallint" : c.Type = &H26 : c.MaxLen = 2
            Case "tinyint" : c.Type = &H26 : c.MaxLen = 1
            Case "bit" : c.Type = &H68 : c.MaxLen = 1
            Case "float" : c.Type = &H6D : c.MaxLen = 8
            Case "real" : c.Type = &H6D : c.MaxLen = 4
            Case "money" : c.Type = &H6E : c.MaxLen = 8
            Case "smallmoney" : c.Type = &H6E : c.MaxLen = 4
            Case "datetime" : c.Type = &H6F : c.MaxLen = 8
            Case "smalldatetime" : c.Type = &H6F : c.MaxLen = 4
            Case "date" : c.Type = &H28
            Case "datetime2" : c.Type = &H2A : c.Scale = CByte(If(lArg < 0, 7, lArg))
            Case "uniqueidentifier" : c.Type = &H24 : c.MaxLen = 16
            Case "decimal", "numeric"
                c.Type = &H6A
                c.Precision = CByte(If(lArg < 0, 18, lArg))
                c.Scale = CByte(If(m.Groups(3).Value = "", 0, CInt(m.Groups(3).Value)))
                ' The length is always 17 in this stub, whatever the precision. SQL Server sends
                ' 5, 9, 13 or 17 bytes for precisions 1–9, 10–19, 20–28 and 29–38.
                c.MaxLen = 17
            Case "nvarchar", "nchar", "ntext", "xml"
                c.Type = &HE7 : c.Collation = DefaultCollation
                ' This stub describes ntext and xml as nvarchar(max), type 0xE7 with length
                ' 0xFFFF. SQL Server describes an ntext column with NTEXT type 0x63 and an xml
                ' column with XML type 0xF1.
                c.MaxLen = If(lArg < 0 OrElse lArg = &HFFFF OrElse m.Groups(1).Value = "ntext" OrElse m.Groups(1).Value = "xml", &HFFFF, lArg * 2)
            Case "varchar", "char", "text"
                c.Type = &HA7 : c.Collation = DefaultCollation
                ' Here text becomes varchar(max). SQL Server sends a text column as TEXT type
                ' 0x23.
                c.MaxLen = If(lArg < 0 OrElse m.Groups(1).Value = "text", &HFFFF, lArg)
            Case "varbinary", "binary", "image"
                c.Type = &HA5
                ' Here image becomes varbinary(max). SQL Server sends an image column as IMAGE
                ' type 0x22.
                c.MaxLen = If(lArg < 0 OrElse m.Groups(1).Value = "image", &HFFFF, lArg)
            Case Else
                Throw New FormatException("column type " & sType)
        End Select
        Return c
    End Function

    ''' <summary>Reads TYPE_INFO; bInMetadata for COLMETADATA (text, ntext and image carry a table name there).</summary>
    Public Shared Function Read(r As TdsReader, bInMetadata As Boolean) As TdsCol
        Dim c As New TdsCol
        c.Type = r.B()
        Select Case c.Type
            Case &H1F : c.MaxLen = 0
            Case &H30, &H32 : c.MaxLen = 1
            Case &H34 : c.MaxLen = 2
            Case &H38, &H3A, &H3B, &H7A : c.MaxLen = 4
            Case &H3C, &H3D, &H3E, &H7F : c.MaxLen = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H2F, &H27, &H2D, &H25 : c.MaxLen = r.B()
            Case &H37, &H3F, &H6A, &H6C : c.MaxLen = r.B() : c.Precision = r.B() : c.Scale = r.B()
            Case &H28 : c.MaxLen = 3
            Case &H29, &H2A, &H2B : c.Scale = r.B()
            Case &HA5, &HAD : c.MaxLen = r.U16()
            Case &HA7, &HAF, &HE7, &HEF : c.MaxLen = r.U16() : c.Collation = r.Bytes(5)
            Case &H22, &H23, &H63
                c.MaxLen = r.I32()
                If c.Type <> &H22 Then c.Collation = r.Bytes(5)
                If bInMetadata Then
                    For i As Integer = 1 To r.B()
                        r.UsVarChar()
                    Next
                End If
            Case &HF1
                If r.B() = 1 Then
                    r.BVarChar() : r.BVarChar() : r.UsVarChar()
                End If
            Case Else
                Throw New NotSupportedException("TDS type 0x" & Hex(c.Type))
        End Select
        Return c
    End Function

    Public Sub WriteTypeInfo(w As TdsWriter)
        w.B(Type)
        Select Case Type
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H2F, &H27, &H2D, &H25 : w.B(CByte(MaxLen))
            Case &H37, &H3F, &H6A, &H6C : w.B(CByte(MaxLen)) : w.B(Precision) : w.B(Scale)
            Case &H29, &H2A, &H2B : w.B(Scale)
            Case &HA5, &HAD : w.U16(MaxLen)
            Case &HA7, &HAF, &HE7, &HEF : w.U16(MaxLen) : w.Bytes(If(Collation, DefaultCollation))
            Case &H22, &H23, &H63
                w.I32(MaxLen)
                If Type <> &H22 Then w.Bytes(If(Collation, DefaultCollation))
            Case &HF1 : w.B(0)
        End Select
    End Sub

    ''' <summary>Reads a value; bInRow for ROW data (text, ntext and image then carry a text pointer).</summary>
    Public Function ReadValue(r As TdsReader, bInRow As Boolean) As Object
        Dim bData As Byte()
        Select Case Type
            Case &H1F
                Return DBNull.Value
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H7A, &H3C, &H3D, &H3E, &H7F
                bData = r.Bytes(MaxLen)
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF, &HF1
                If IsPlp Then
                    bData = r.Plp()
                Else
                    Dim lLen As Integer = r.U16()
                    bData = If(lLen = &HFFFF, Nothing, r.Bytes(lLen))
                End If
            Case &H22, &H23, &H63
                If bInRow Then
                    Dim lPtr As Integer = r.B()
                    If lPtr = 0 Then Return DBNull.Value
                    r.Bytes(lPtr + 8)
                End If
                Dim lLen As Integer = r.I32()
                bData = If(lLen = -1, Nothing, r.Bytes(lLen))
            Case Else
                Dim lLen As Integer = r.B()
                bData = If(lLen = 0, Nothing, r.Bytes(lLen))
        End Select
        If bData Is Nothing Then Return DBNull.Value
        Return Decode(bData)
    End Function

    Private Function Decode(b As Byte()) As Object
        Select Case Type
            Case &H30, &H32, &H34, &H38, &H7F, &H26
                Select Case b.Length
                    Case 1 : Return If(Type = &H32, CObj(b(0) <> 0), b(0))
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D
                If b.Length = 4 Then Return BitConverter.ToSingle(b, 0)
                Return BitConverter.ToDouble(b, 0)
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000D
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return mdBase1900.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return mdBase1900.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
            Case &H37, &H3F, &H6A, &H6C
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(b.Length - 1, 12))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, Scale)
            Case &H24 : Return New Guid(b)
            Case &H28 : Return New DateTime(ThreeBytes(b, 0) * TimeSpan.TicksPerDay)
            Case &H29 : Return New TimeSpan(TimeUnits(b, b.Length))
            Case &H2A : Return New DateTime(ThreeBytes(b, b.Length - 3) * TimeSpan.TicksPerDay + TimeUnits(b, b.Length - 3))
            Case &H2B
                Dim lOffset As Integer = BitConverter.ToInt16(b, b.Length - 2)
                Dim dUtc As New DateTime(ThreeBytes(b, b.Length - 5) * TimeSpan.TicksPerDay + TimeUnits(b, b.Length - 5))
                Return New DateTimeOffset(dUtc.AddMinutes(lOffset), TimeSpan.FromMinutes(lOffset))
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23, &H2F, &H27 : Return moAnsi.GetString(b)
            Case Else : Return b
        End Select
    End Function

    Private Shared Function ThreeBytes(b As Byte(), lAt As Integer) As Long
        Return b(lAt) Or (CLng(b(lAt + 1)) << 8) Or (CLng(b(lAt + 2)) << 16)
    End Function
    Private Function TimeUnits(b As Byte(), lLen As Integer) As Long
        Dim lUnits As Long = 0
        For i As Integer = lLen - 1 To 0 Step -1
            lUnits = (lUnits << 8) Or b(i)
        Next
        Return lUnits * CLng(10 ^ (7 - Scale))
    End Function

    ''' <summary>Writes a value (Nothing or DBNull for NULL) in this type.</summary>
    Public Sub WriteValue(w As TdsWriter, oValue As Object)
        Dim bData As Byte() = If(oValue Is Nothing OrElse IsDBNull(oValue), Nothing, Encode(oValue))
        If IsPlp Then
            If bData Is Nothing Then
                w.I64(-1)
            Else
                w.I64(bData.Length)
                If bData.Length > 0 Then w.I32(bData.Length) : w.Bytes(bData)
                w.I32(0)
            End If
        ElseIf Type = &HA5 OrElse Type = &HAD OrElse Type = &HA7 OrElse Type = &HAF OrElse Type = &HE7 OrElse Type = &HEF Then
            If bData Is Nothing Then w.U16(&HFFFF) Else w.U16(bData.Length) : w.Bytes(bData)
        ElseIf Type = &H22 OrElse Type = &H23 OrElse Type = &H63 Then
            If bData Is Nothing Then w.I32(-1) Else w.I32(bData.Length) : w.Bytes(bData)
        Else
            If bData Is Nothing Then w.B(0) Else w.B(CByte(bData.Length)) : w.Bytes(bData)
        End If
    End Sub

    Private Function Encode(v As Object) As Byte()
        Select Case Type
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case MaxLen
                    Case 1 : Return {CByte(v)}
                    Case 2 : Return BitConverter.GetBytes(CShort(v))
                    Case 4 : Return BitConverter.GetBytes(CInt(v))
                    Case Else : Return BitConverter.GetBytes(CLng(v))
                End Select
            Case &H68, &H32 : Return {If(CBool(v), CByte(1), CByte(0))}
            Case &H6D, &H3B, &H3E
                If MaxLen = 4 Then Return BitConverter.GetBytes(CSng(v))
                Return BitConverter.GetBytes(CDbl(v))
            Case &H6E, &H3C, &H7A
                Dim lMoney As Long = CLng(Decimal.Round(CDec(v) * 10000D))
                If MaxLen = 4 Then Return BitConverter.GetBytes(CInt(lMoney))
                Return BitConverter.GetBytes(CInt(lMoney >> 32)).Concat(BitConverter.GetBytes(CUInt(lMoney And &HFFFFFFFFL))).ToArray
            Case &H6F, &H3A, &H3D
                Dim d As DateTime = CDate(v)
                Dim lDays As Integer = (d.Date - mdBase1900).Days
                If MaxLen = 4 Then
                    Return BitConverter.GetBytes(CUShort(lDays)).Concat(BitConverter.GetBytes(CUShort(Math.Round(d.TimeOfDay.TotalMinutes)))).ToArray
                End If
                Return BitConverter.GetBytes(lDays).Concat(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond)))).ToArray
            Case &H6A, &H6C, &H37, &H3F
                Dim dValue As Decimal = Decimal.Round(CDec(v), Scale)
                Dim dMantissa As Decimal = Decimal.Truncate(Math.Abs(dValue) * CDec(10 ^ Scale))
                Dim lBits As Integer() = Decimal.GetBits(dMantissa)
                Dim bOut(MaxLen - 1) As Byte
                bOut(0) = If(dValue < 0, CByte(0), CByte(1))
                Dim bMantissa As Byte() = BitConverter.GetBytes(lBits(0)).Concat(BitConverter.GetBytes(lBits(1))).Concat(BitConverter.GetBytes(lBits(2))).Concat(New Byte(3) {}).ToArray
                Array.Copy(bMantissa, 0, bOut, 1, MaxLen - 1)
                Return bOut
            Case &H24 : Return If(TypeOf v Is Guid, CType(v, Guid), New Guid(CStr(v))).ToByteArray
            Case &H28 : Return DateBytes(CDate(v))
            Case &H2A
                Dim d As DateTime = CDate(v)
                Return TimeBytes(d.TimeOfDay.Ticks).Concat(DateBytes(d)).ToArray
            Case &H29 : Return TimeBytes(CType(v, TimeSpan).Ticks)
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetBytes(CStr(v))
            Case &HA7, &HAF, &H23 : Return moAnsi.GetBytes(CStr(v))
            Case Else : Return CType(v, Byte())
        End Select
    End Function

    Private Shared Function DateBytes(d As DateTime) As Byte()
        Return BitConverter.GetBytes(d.Date.Ticks \ TimeSpan.TicksPerDay).Take(3).ToArray
    End Function
    Private Function TimeBytes(lTicks As Long) As Byte()
        Dim lLen As Integer = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
        Return BitConverter.GetBytes(lTicks \ CLng(10 ^ (7 - Scale))).Take(lLen).ToArray
    End Function

    ''' <summary>A value as a script writes it (Nothing for NULL), converted to this type.</summary>
    Public Function ToValue(s As String) As Object
        If s Is Nothing Then Return DBNull.Value
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        Select Case Type
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case MaxLen
                    Case 1 : Return Byte.Parse(s, ci)
                    Case 2 : Return Short.Parse(s, ci)
                    Case 4 : Return Integer.Parse(s, ci)
                    Case Else : Return Long.Parse(s, ci)
                End Select
            Case &H68, &H32 : Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
            Case &H6D, &H3B, &H3E : Return Double.Parse(s, ci)
            Case &H6E, &H3C, &H7A, &H6A, &H6C, &H37, &H3F : Return Decimal.Parse(s, NumberStyles.Float, ci)
            Case &H6F, &H3A, &H3D, &H28, &H2A : Return DateTime.Parse(s, ci)
            Case &H29 : Return TimeSpan.Parse(s, ci)
            Case &H24 : Return New Guid(s)
            Case &HA5, &HAD, &H22, &H2D, &H25
                Dim sHex As String = If(s.StartsWith("0x", StringComparison.OrdinalIgnoreCase), s.Substring(2), s)
                Return Enumerable.Range(0, sHex.Length \ 2).Select(Function(i) Convert.ToByte(sHex.Substring(i * 2, 2), 16)).ToArray
            Case Else : Return s
        End Select
    End Function
End Class

End Namespace

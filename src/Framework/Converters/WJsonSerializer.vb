' Converts between JSON text and ASObject maps, arrays, DataTables, DataRows and XML, using
' Newtonsoft.Json readers and writers. Parsing walks the token stream by hand: DeserializeObject
' and DeserializeArray hand nested objects to dObj and nested arrays to dArr, which call each
' other recursively and share the caller's reader. Writing goes either through JsonConvert
' (ASObject, XML) or through a JsonTextWriter over a UTF-8 StringWriterWithEncoding (tables, rows,
' arrays), with formatOutput choosing indentation. The XML-to-ASObject paths chain SerializeXML
' into DeserializeObject.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Data.SqlClient
Imports WelneLio.Framework.Converters
Imports WelneLio.Support
Imports com.TheSilentGroup.Fluorine
Imports System.Xml

Namespace Framework.Converters
Public Class WJsonSerializer
	''' <summary>
	''' Read by the DataTable, DataRow and array writers to choose indented or single-line output;
	''' it has no effect on SerializeASObject.
	''' </summary>
	Public formatOutput As Boolean = False
	''' <summary>
	''' Used for logging in DeserializeObject and for quoting text in SerializeField.
	''' </summary>
	Private u As New WelneLio.Support.Utilities

	''' <summary>
	''' Reads a top-level JSON array of objects or strings into a flat array. Each top-level object
	''' becomes one ASObject, added when its EndObject arrives and only once a StartArray has been
	''' seen. Top-level strings and dates are added directly, while numbers, booleans and nulls
	''' outside an object are dropped.
	''' </summary>
	Public Function DeserializeArray(ByVal value As String) As System.Array
		Dim sr As New IO.StringReader(value)
		Dim reader As JsonReader = New JsonTextReader(sr)
		Dim records As New ArrayList
		Dim arrayStarted As Boolean = False
		Dim c As ASObject
		Dim propName As String = ""
		While reader.Read
			Select Case reader.TokenType
				Case JsonToken.StartArray
					arrayStarted = True
				Case JsonToken.StartObject
					' A pending property name means this object is a value inside the current
					' record, so it is parsed by dObj. dObj consumes up to its own EndObject, so
					' the outer EndObject case only fires for the record itself.
					If propName.Length > 0 Then
						c(propName) = dObj(reader)
						propName = ""
					Else
						c = New ASObject
					End If
				Case JsonToken.PropertyName
					propName = reader.Value
				Case JsonToken.EndObject
					If arrayStarted Then records.Add(c)
				Case JsonToken.EndArray
				Case JsonToken.Integer, JsonToken.Float, JsonToken.String, JsonToken.Boolean, JsonToken.Null, JsonToken.Date
					If propName.Length > 0 Then
						c(propName) = reader.Value
						propName = ""
					Else
						' Only string and date scalars count as array elements here. For example,
						' [1,"a"] yields just "a".
						If reader.TokenType = JsonToken.String OrElse reader.TokenType = JsonToken.Date Then
							records.Add(reader.Value)
						End If
					End If
			End Select
		End While
		Return records.ToArray
	End Function

	Public Function DeserializeObject(ByVal value As String) As com.TheSilentGroup.Fluorine.ASObject
		' A Nothing input gives an empty map rather than an error.
		If IsNothing(value) Then Return New ASObject
		u.LogMessage(" Value passed In Here: " & value, False, False)
		Try
			Dim sr As New IO.StringReader(value)
			Dim reader As JsonReader = New JsonTextReader(sr)
			reader.Read()
			' An object root is returned as-is. An array root is wrapped under the key "array", so
			' callers always get a map.
			If reader.TokenType = JsonToken.StartObject Then Return dObj(reader)
			If reader.TokenType = JsonToken.StartArray Then
				Dim obj As New ASObject
				obj("array") = dArr(reader)
				Return obj
			End If

		Catch ex As Exception
			u.LogMessage("error Message" & ex.Message, False, False)
		End Try
	End Function
	''' <summary>
	''' Builds one ASObject from the reader, which must already be positioned on a StartObject. Each
	''' PropertyName is held in propName until the next value or container consumes it. The method
	''' returns at the matching EndObject, leaving the reader just past it for the caller.
	''' </summary>
	Private Function dObj(ByVal reader As JsonReader) As ASObject
		Dim arrayStarted As Boolean = False
		Dim obj As New ASObject
		Dim propName As String = ""
		Dim ticks As Long = 0
		While reader.Read
			' record property name that we will apply to the next object we hit (special case: array)
			Select Case reader.TokenType
				Case JsonToken.StartArray
					If propName.Length > 0 Then
						obj(propName) = dArr(reader)
						propName = ""
					End If
				Case JsonToken.StartObject
					If propName.Length > 0 Then
						obj(propName) = dObj(reader)
						propName = ""
					End If
				Case JsonToken.EndObject
					Return obj
				Case JsonToken.PropertyName
					propName = reader.Value
				' Dates are stored as text with no zone suffix. For example, a token for 5 March
				' 2020 14:30:00 becomes "2020-03-05T14:30:00".
				Case JsonToken.Date
					If propName.Length > 0 Then
						obj(propName) = CDate(reader.Value).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss")
						propName = ""
					End If
				Case JsonToken.Integer, JsonToken.Float, JsonToken.String, JsonToken.Boolean, JsonToken.Null
					If propName.Length > 0 Then
						obj(propName) = reader.Value
						propName = ""
					End If
			End Select
		End While
		Return obj
	End Function
	''' <summary>
	''' Collects elements until the matching EndArray, recursing through dObj and itself for nested
	''' containers. Null and undefined elements are not added, so [1,null,2] yields a two-item
	''' array.
	''' </summary>
	Private Function dArr(ByVal reader As JsonReader) As System.Array
		Dim arr As New ArrayList
		While reader.Read
			Select Case reader.TokenType
				Case JsonToken.StartObject
					arr.Add(dObj(reader))
				Case JsonToken.StartArray
					arr.Add(dArr(reader))
				Case JsonToken.Date
					arr.Add(CDate(reader.Value).ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss"))
				Case JsonToken.Boolean
					arr.Add(reader.Value)
				Case JsonToken.Float
					arr.Add(reader.Value)
				Case JsonToken.Integer
					arr.Add(reader.Value)
				Case JsonToken.String
					arr.Add(reader.Value)
				Case JsonToken.EndArray
					Return arr.ToArray
				Case JsonToken.Null, JsonToken.Undefined
				Case JsonToken.EndObject
			End Select
		End While
		Return arr.ToArray
	End Function

	''' <summary>
	''' Only DateTime values are affected by timeFormat, through the ISO date converter. All other
	''' values go through JsonConvert's default rules.
	''' </summary>
	Public Function SerializeASObject(ByVal val As com.TheSilentGroup.Fluorine.ASObject, Optional ByVal timeFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss") As String
		Dim d As New Json.Converters.IsoDateTimeConverter
		d.DateTimeFormat = timeFormat
		Return JsonConvert.SerializeObject(val,
		New JsonConverter() {d}
		)
	End Function

	''' <summary>
	''' Writes the table as a JSON array with one object per row, in row and column order.
	''' </summary>
	Public Function SerializeDataTable(ByVal val As System.Data.DataTable, Optional ByVal timeFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss") As String
		Dim strWriter As com.TheSilentGroup.Fluorine.StringWriterWithEncoding = New StringWriterWithEncoding(New Text.StringBuilder, Text.Encoding.UTF8)
		Dim w As New JsonTextWriter(strWriter)
		If formatOutput Then
			w.Formatting = Newtonsoft.Json.Formatting.Indented
		Else
			w.Formatting = Newtonsoft.Json.Formatting.None
		End If
		w.WriteStartArray()
		For Each r As DataRow In val.Rows
			w.WriteStartObject()
			For Each c As DataColumn In val.Columns
				' DBNull columns are left out entirely rather than written as null, so rows in the
				' same output can have different keys.
				If Not IsDBNull(r(c.ColumnName)) Then
					w.WritePropertyName(c.ColumnName)
					' Guids are written as their string form and dates as text in timeFormat.
					' Every other type goes to the writer's own WriteValue handling.
					Select Case r(c.ColumnName).GetType().FullName
						Case "System.Guid"
							w.WriteValue(r(c.ColumnName).ToString)
						Case "System.DateTime"
							Dim d As Date = r(c.ColumnName)
							w.WriteValue(d.ToString(timeFormat))
						Case Else
							w.WriteValue(r(c.ColumnName))
					End Select
				End If
			Next
			w.WriteEndObject()
		Next
		w.WriteEndArray()
		' Flushing pushes buffered writer output into the StringBuilder before it is read.
		w.Flush()
		Return strWriter.GetStringBuilder().ToString()
	End Function
	''' <summary>
	''' Uses the same per-column rules as SerializeDataTable, but writes a single object for one
	''' row.
	''' </summary>
	Public Function SerializeDataRow(ByVal row As System.Data.DataRow, Optional ByVal timeFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss") As String
		Dim strWriter As com.TheSilentGroup.Fluorine.StringWriterWithEncoding = New StringWriterWithEncoding(New Text.StringBuilder, Text.Encoding.UTF8)
		Dim w As New JsonTextWriter(strWriter)
		If formatOutput Then
			w.Formatting = Newtonsoft.Json.Formatting.Indented
		Else
			w.Formatting = Newtonsoft.Json.Formatting.None
		End If

		w.WriteStartObject()
		For Each c As DataColumn In row.Table.Columns
			If Not IsDBNull(row(c.ColumnName)) Then
				w.WritePropertyName(c.ColumnName)
				Select Case row(c.ColumnName).GetType().FullName
					Case "System.Guid"
						w.WriteValue(row(c.ColumnName).ToString)
					Case "System.DateTime"
						Dim d As Date = row(c.ColumnName)
						w.WriteValue(d.ToString(timeFormat))
					Case Else
						w.WriteValue(row(c.ColumnName))
				End Select
			End If
		Next
		w.WriteEndObject()
		w.Flush()
		Return strWriter.GetStringBuilder().ToString()
	End Function
	''' <summary>
	''' Copies row values into a map, either for all columns or only for the names listed in fields.
	''' Requested names that are not columns are skipped, and a Nothing row gives an empty map.
	''' </summary>
	Public Function getASObjectFromDataRow(ByVal row As System.Data.DataRow, Optional ByVal fields As String = "") As ASObject
		Dim ao As New ASObject
		If Not row Is Nothing Then
			Dim delim As String = ","
			' The later checks override the earlier ones, so ";" wins over "|", which wins over
			' ",". For example, "a|b;c" splits on ";" into "a|b" and "c".
			If fields.Contains("|") Then delim = "|"
			If fields.Contains(";") Then delim = ";"
			If fields.Length > 0 Then
				Dim flds() As String = fields.Split(delim)
				For Each s As String In flds
					If row.Table.Columns.Contains(s) Then
						ao(s) = row(s)
					End If
				Next
			Else
				For Each c As DataColumn In row.Table.Columns
					ao(c.ColumnName) = row(c.ColumnName)
				Next
			End If

		End If
		Return ao
	End Function
	''' <summary>
	''' Each element is expected to be an ASObject and is written as raw JSON from
	''' SerializeASObject. The commas are inserted by hand between elements.
	''' </summary>
	Public Function SerializeArray(ByVal val As System.Array) As String
		Dim strWriter As com.TheSilentGroup.Fluorine.StringWriterWithEncoding = New StringWriterWithEncoding(New Text.StringBuilder, Text.Encoding.UTF8)
		Dim w As New JsonTextWriter(strWriter)
		Dim s As ASObject
		Dim firstPass As Boolean = True
		If formatOutput Then
			w.Formatting = Newtonsoft.Json.Formatting.Indented
		Else
			w.Formatting = Newtonsoft.Json.Formatting.None
		End If

		w.WriteStartArray()
		For i As Long = 0 To val.Length - 1
			If Not firstPass Then w.WriteRaw(",") Else firstPass = False
			s = val(i)
			w.WriteRaw(SerializeASObject(s))
		Next
		w.WriteEndArray()
		w.Flush()
		Return strWriter.GetStringBuilder().ToString()
	End Function
	''' <summary>
	''' Produces a name/value fragment such as Qty=5, Name='Bob' or Note=null. Numbers are left
	''' bare, and other values are quoted with single quotes.
	''' </summary>
	Public Function SerializeField(ByVal row As System.Data.DataRow, ByVal fld As String, Optional ByVal separator As String = "=") As String
		Dim col As System.Data.DataColumn = row.Table.Columns(fld)
		Dim r As String = ""
		r = col.ColumnName & separator
		If Not IsDBNull(row(col.ColumnName)) Then
			Select Case row(col.ColumnName).GetType().FullName
				Case "System.Guid"
					r &= "'" & row(col.ColumnName).ToString & "'"
				Case "System.DateTime"
					Dim d As Date = row(col.ColumnName)
					' The Z in this format is a literal character, so it is appended whatever the
					' date's kind.
					r &= "'" & d.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ssZ") & "'"
				Case Else
					' IsNumeric also accepts numeric-looking strings. For example, a text value
					' "42" is written unquoted, as Qty=42.
					If IsNumeric(row(col.ColumnName)) Then
						r &= row(col.ColumnName)
					Else
						r &= "'" & u.JSSafe(row(col.ColumnName), False) & "'"
					End If
			End Select
		Else
			r &= "null"
		End If
		Return r
	End Function
	''' <summary>
	''' Maps column names to "number", "int" or "date" by the column's .NET type name. Columns whose
	''' type name matches none of the cases get no entry.
	''' </summary>
	Public Function SerializeColumns(ByVal dt As DataTable) As ASObject
		Dim cols As New ArrayList
		Dim firstPass As Boolean = True
		Dim obj As ASObject = New ASObject
		For Each c As System.Data.DataColumn In dt.Columns
			Select Case c.DataType.Name
				Case "Decimal", "Money"
					obj(c.ColumnName) = "number"
				Case "Int32", "Int64", "Long", "Int"
					obj(c.ColumnName) = "int"
				Case "DateTime", "Date"
					obj(c.ColumnName) = "date"
			End Select
		Next
		Return obj
	End Function
	Public Function SerializeXML(ByVal val As System.Xml.XmlNode) As String
		Return JsonConvert.SerializeXmlNode(val)
	End Function
	''' <summary>
	''' Parses the string as XML and converts only its document element to JSON.
	''' </summary>
	Public Function SerializeXML(ByVal val As String) As String
		Dim doc As New XmlDocument
		doc.LoadXml(val)
		Return JsonConvert.SerializeXmlNode(doc.DocumentElement)
	End Function
	Public Function DeserializeXML(ByVal val As String) As System.Xml.XmlNode
		Return JsonConvert.DeserializeXmlNode(val)
	End Function
	Public Function XMLToASObject(ByVal val As System.Xml.XmlNode) As com.TheSilentGroup.Fluorine.ASObject
		' Round-trips through JSON text so the result follows the same parsing rules as
		' DeserializeObject.
		Dim j As String = SerializeXML(val)
		Return DeserializeObject(j)
	End Function
	''' <summary>
	''' By default the string is treated as a file path or URI to load. When stringIsPath is False,
	''' it is parsed as XML text instead.
	''' </summary>
	Public Function XMLToASObject(ByVal val As String, Optional ByVal stringIsPath As Boolean = True) As com.TheSilentGroup.Fluorine.ASObject
		Dim doc As New XmlDocument
		If stringIsPath Then
			doc.Load(val)
		Else
			doc.LoadXml(val)
		End If
		Dim j As String = SerializeXML(doc.DocumentElement)
		Return DeserializeObject(j)
	End Function
End Class
End Namespace

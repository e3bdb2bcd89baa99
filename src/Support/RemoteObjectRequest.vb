' Builds requests in the layout RemoteObjectHandler.initRequest reads, with an encrypted
' authentication ticket and a parameters object. It also reads tables, rows and errors back out of
' a handler's response. Because the class is itself an ASObject, a built request can be passed
' straight to a handler. The helper functions take the response as an argument and leave the
' request's own entries alone.
Option Explicit On

Imports com.TheSilentGroup.Fluorine

Namespace Support
Public Class RemoteObjectRequest
    Inherits ASObject

    Public Sub New(companyKey As Int64, userKey As Int64)
        ' Encrypts userKey, then companyKey, joined by a bar and using the same flags initRequest
        ' passes to Decrypt, so the handler splits them back in this order.
        Me("authentication") = u.Encrypt(userKey.ToString & "|" & companyKey.ToString, True, False)
        Me("parameters") = New ASObject
    End Sub

    Public Sub New(request As ASObject)
        ' Copies only top-level entries; a nested parameters object is the same instance as in the
        ' source request.
        For Each de As DictionaryEntry In request

            Me(de.Key) = de.Value
        Next
    End Sub

    ''' <summary>
    ''' Leaves no parameters entry, so addParam fails until setParms or clearParams provides one.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub addParam(paramName As String, value As Object)

        ' Uses late-bound indexing into the parameters object; setting a name that already exists
        ' replaces its value.
        Me("parameters")(paramName) = value

    End Sub

    Public Sub addParamDM(paramName As String, Optional ByRef insertedItems As Array = Nothing, Optional ByRef updatedItems As Array = Nothing, Optional ByRef deletedItems As Array = Nothing)
        ' Missing lists become empty arrays, and because the arguments are ByRef, the caller's
        ' variables receive those arrays too.
        If insertedItems Is Nothing Then
            insertedItems = (New ArrayList).ToArray
        End If
        If updatedItems Is Nothing Then
            updatedItems = (New ArrayList).ToArray
        End If
        If deletedItems Is Nothing Then
            deletedItems = (New ArrayList).ToArray
        End If

        Dim tmp As New ASObject
        tmp("insertedItems") = insertedItems
        tmp("updatedItems") = updatedItems
        tmp("deletedItems") = deletedItems
        addParam(paramName, tmp)


    End Sub

    Public Sub clearParams()
        'keep the authentication
        Dim tmp As String = CType(Me("authentication"), String)
        ' Drops everything except authentication, including any tranID, then adds a fresh, empty
        ' parameters object.
        Me.Clear()
        Me("authentication") = tmp
        Me("parameters") = New ASObject

    End Sub

    Public Overloads Sub setParms(parms As ASObject)
        Me("parameters") = parms
    End Sub


    Private u As New Utilities

    Public Function getDataTable(response As ASObject, Optional tableName As String = "table") As DataTable
        If Not response Is Nothing Then
            If Not response("data") Is Nothing Then
                Try
                    ' A failed cast yields Nothing rather than an exception, and an absent table
                    ' name also yields Nothing.
                    Return CType(response("data")(tableName), DataTable)
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function getDataRow(response As ASObject, Optional tableName As String = "table") As DataRow
        ' Only the first row is returned; an empty or missing table gives Nothing.
        Dim tbl As DataTable = getDataTable(response, tableName)
        If Not tbl Is Nothing Then
            If tbl.Rows.Count > 0 Then
                Return tbl.Rows(0)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function getASObjectFromFirstRow(response As ASObject, Optional tableName As String = "table") As ASObject
        Dim dr As DataRow = getDataRow(response, tableName)
        Dim record As ASObject
        If Not dr Is Nothing Then
            record = buildASObjectFromDataRow(dr)
        End If

        ' Never returns Nothing: a missing row gives an empty object.
        If record Is Nothing Then
            Return New ASObject
        Else
            Return record
        End If

    End Function

    Public Function getArrayFromDataTable(dt As DataTable) As Array
        Dim ar As New ArrayList
        Dim row As DataRow
        Dim o As ASObject

        If Not dt Is Nothing Then
            ' Produces one object per row, in row order; a Nothing table gives an empty array.
            For Each row In dt.Rows
                o = buildASObjectFromDataRow(row)
                ar.Add(o)
            Next
        End If
        Return ar.ToArray
    End Function

    Public Function getArrayFromDataTable(response As ASObject, Optional tableName As String = "table") As Array
        Dim dt As DataTable = getDataTable(response, tableName)
        Return getArrayFromDataTable(dt)

    End Function

    Public Function responseErrorsExist(response As ASObject) As Boolean
        If Not response Is Nothing Then
            If Not response.Item("errors") Is Nothing Then
                Dim errors As Array
                ' Errors may be held as an Array or as an ArrayList, the latter being what
                ' appendError builds; any other type counts as no errors.
                If TypeOf (response("errors")) Is Array Then
                    errors = CType(response("errors"), Array)
                ElseIf TypeOf (response("errors")) Is ArrayList Then
                    errors = CType(CType(response("errors"), ArrayList).ToArray, Array)
                Else
                    Return False
                End If
                If Not errors Is Nothing Then
                    If errors.Length > 0 Then
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    Public Function getResponseErrorMessage(response As ASObject) As String
        Dim msg As String = ""
        If Not response Is Nothing Then
            If Not response("errors") Is Nothing Then
                Dim errors As Array
                If TypeOf (response("errors")) Is Array Then
                    errors = CType(response("errors"), Array)
                ElseIf TypeOf (response("errors")) Is ArrayList Then
                    errors = CType(CType(response("errors"), ArrayList).ToArray, Array)
                Else
                    Return ""
                End If
                If Not errors Is Nothing Then
                    For i As Int32 = 0 To errors.Length - 1
                        ' Messages are joined with no separator, so errors "A" and "B" give "AB".
                        msg += u.OverrideBlank(errors(i)("message"))
                    Next
                End If
            End If
        End If

        Return msg

    End Function

    Public Function buildASObjectFromDataRow(row As DataRow) As ASObject
        Dim o As New ASObject
        Dim dc As DataColumn

        If Not row Is Nothing Then
            For Each dc In row.Table.Columns
                ' Keys are column names and values are the raw cell values, DBNull included.
                o(dc.ColumnName) = row(dc.ColumnName)
            Next
        End If
        Return o
    End Function

    Public Function buildASObjectFromDataRow(tbl As DataTable) As ASObject
        Dim o As New ASObject
        Dim dc As DataColumn

        If Not tbl Is Nothing Then
            If tbl.Rows.Count > 0 Then
                ' Only the first row is copied; an empty or missing table gives an empty object.
                Dim dr As DataRow = tbl.Rows(0)
                For Each dc In dr.Table.Columns
                    o(dc.ColumnName) = dr(dc.ColumnName)
                Next
            End If
        End If
        Return o
    End Function

    Public Function buildASObjectFromDataRows(listOfRows As ArrayList) As ASObject
        Dim o As New ASObject
        Dim dc As DataColumn

        If Not listOfRows Is Nothing Then
            For Each obj As Object In listOfRows
                ' Columns from every row are merged into one object, so a later row overwrites an
                ' earlier row's column of the same name: {A=1,B=2} then {A=3} gives {A=3,B=2}.
                If TypeOf obj Is DataRow Then
                    For Each dc In obj.Table.Columns
                        o(dc.ColumnName) = obj(dc.ColumnName)
                    Next
                Else
                    ' Any item that is not a DataRow is enumerated, and each of its elements is
                    ' cast to DataRow.
                    For Each row As DataRow In obj
                        For Each dc In row.Table.Columns
                            o(dc.ColumnName) = row(dc.ColumnName)
                        Next
                    Next
                End If
            Next
        End If

        Return o
    End Function

End Class
End Namespace

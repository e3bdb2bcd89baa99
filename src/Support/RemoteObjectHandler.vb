' Derived handlers call initRequest first, which builds a fresh response, places the shared data
' object inside it and fills userKey and companyKey from the ticket. They then add tables and
' errors, and return setResponse. The response, data, parms and timing fields are instance state
' shared by all these methods. Database logging happens only when the ticket's user equals the
' LogUserKey application setting; initRequest opens an entry and setEndTime closes it.
Option Explicit On

Imports com.TheSilentGroup.Fluorine

Namespace Support
''' <summary>
''' Base for remote methods. initRequest builds the response and checks the ticket. The append
''' methods collect errors and warnings. setResponse stamps the duration and closes the database log
''' entry. Handlers call the Utilities helpers they inherit without a qualifier.
''' </summary>
Public Class RemoteObjectHandler
    Inherits Utilities

#Region "Core"
    Private Function exec(request As ASObject) As ASObject

        ' On a failed ticket the response already carries the Invalid Authentication error, so it
        ' is returned as is.
        If Not initRequest(request) Then
            Return (response)
        End If

        'call the specific argument
        Dim s As String = parms("Test")
        For Each de As DictionaryEntry In parms

            s = de.Key & " " & de.Key
        Next

        Dim l As DAL = New DAL

        data.Add("users", l.ExecuteDataTable(CommandType.Text, "Select * from tUser Where CompanyKey = 100"))
        data.Add("items", l.ExecuteDataTable(CommandType.Text, "Select * from tItem Where CompanyKey = 100"))
        data.Add("session", l.ExecuteDataTable(CommandType.Text, "Select * from tSession Where EntityKey = 16"))

        appendError("This is an error", "hi", 12, "item")
        Return (response)

    End Function
#End Region

    'Optional handling for security and errors
    Public Overridable Function initRequest(request As ASObject, Optional validateTicket As Boolean = True) As Boolean
        'header values
        response = New ASObject
        response("tranID") = request("tranID")

        'init params
        Data = New ASObject
        ' data is replaced by a new object and stored in the response by reference, so anything
        ' later added to data, for example through addTable, is sent with no further assignment.
        response("data") = Data

        parms = CType(request("parameters"), ASObject)
        parmProp = CType(request("parameterProperties"), ASObject)

        Dim ticket As String = request("authentication")
        If validateTicket Then

            Dim decryptedString As String = m.Decrypt(ticket, True, False)
            ' The ticket decrypts to userKey|companyKey, as RemoteObjectRequest builds it; "42|7"
            ' gives userKey 42 and companyKey 7, while text with no separator, including an empty
            ' result, fails here.
            Dim dc() As String = Split(decryptedString, "|")
            If dc.Length = 1 Then
                'invalid ticket
                appendError("Invalid Authentication")
                Return False
            End If
            ' Timing starts only once the ticket has split, so serverDuration covers the work
            ' after authentication; on the failure path above, startTime keeps its value from
            ' construction.
            startTime = Now
            If m.ValidateNumber(dc(0), "") And m.ValidateNumber(dc(1), "") Then

                userKey = CType(dc(0), Int64)
                CompanyKey = CType(dc(1), Int64)


                ' A blank LogUserKey setting reads as 0, and a value is kept only when it equals
                ' the ticket's user, so a setting of 42 logs requests from user 42 and from no one
                ' else.
                logUserKey = CType(m.OverrideBlank(m.GetAppSetting("LogUserKey"), 0, ""), Int64)
                If Not logUserKey = userKey Then
                    logUserKey = 0
                End If

                If logUserKey > 0 Then 'and a user is logged in
                    'get the method and parms and see if we should be logging
                    methodName = m.OverrideBlank(request("methodName"))
                    ' Collects procedureName from the parameters and sql from the request, each
                    ' after a line break, to store with the log entry.
                    Dim logParms As String = ""
                    If parms.ContainsKey("procedureName") Then
                        logParms += vbCrLf & parms("procedureName")
                    End If
                    If request.ContainsKey("sql") Then
                        logParms += vbCrLf & request("sql")
                    End If

                    If Not logParms Is Nothing Then
                        Try
                            l.RemoveParameters()
                            l.AddParameter("@UserKey", logUserKey, 0, 0)
                            l.AddParameter("@Method", methodName, 0, 0)
                            l.AddParameter("@Parameters", m.OverrideBlank(logParms), 0, 0)
                            l.ExecNonQuery("sptDBLogInsert")
                            ' setEndTime later uses this key to mark the entry complete; if the
                            ' insert fails, the error goes to Debug output and the request still
                            ' succeeds.
                            logKey = l.ReturnValue
                            l.RemoveParameters()

                        Catch ex As Exception
                            Debug.WriteLine(ex.Message)
                        End Try
                    Else
                        logKey = 0
                    End If

                End If

                Return True
            Else
                appendError("Invalid Authentication")
                Return False
            End If
        Else
            ' With validation skipped, userKey and companyKey are left untouched.
            startTime = Now
            Return True
        End If

    End Function

    Protected Sub setEndTime()

        endTime = Now
        ' Ticks are 100-nanosecond units, so dividing by 10,000,000 gives seconds; a gap of
        ' 25,000,000 ticks reports 2.5.
        response("serverDuration") = (endTime.Ticks - startTime.Ticks) / 10000000.0

        ' Only requests that opened a log entry in initRequest close one here; failures are
        ' written to Debug and otherwise ignored.
        If logKey > 0 Then
            'finish logging
            Try
                l.RemoveParameters()
                l.AddParameter("@DBLogKey", logKey, 0, 0)
                l.ExecNonQuery("sptDBLogUpdateComplete")

            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
        End If

    End Sub

    Public response As ASObject
    Public companyKey As Int64
    Public userKey As Int64
    ''' <summary>
    ''' The initializer matters only before initRequest runs, because initRequest replaces this
    ''' object on every call.
    ''' </summary>
    Public data As New ASObject
    Public parms As ASObject
    Protected parmProp As ASObject

    ''' <summary>
    ''' One connection object serves the log procedures and the parameterless addIdentity overload.
    ''' </summary>
    Protected l As New DAL
    Protected m As New Utilities
    Protected dt As DataTable
    Dim logID As String = ""
    Dim logKey As Int64 = 0
    Dim methodName As String = ""
    Dim logUserKey As Int64 = 0
    Dim startTime As DateTime = Now
    Dim endTime As DateTime

    Protected msRegistrationError As String = ""


    Public Sub appendError(ByVal message As String, Optional entity As String = "", Optional rowindexOrKey As Int64 = 0, Optional errorType As String = "")
        ' Creating the response here lets an error be recorded even before initRequest has run.
        If response Is Nothing Then
            response = New ASObject
        End If

        If Not response.ContainsKey("errors") Then
            response.Item("errors") = New ArrayList
        End If
        Dim t As New ASObject
        Dim errors As ArrayList = CType(response.Item("errors"), ArrayList)

        t.Add("message", message)
        t.Add("entity", entity)
        ' rowIndex holds whatever row index or record key the caller passes, and 0 when none is
        ' given.
        t.Add("rowIndex", rowindexOrKey)
        t.Add("errorType", errorType)
        errors.Add(t)
    End Sub

    Public Sub appendWarning(ByVal message As String, Optional entity As String = "", Optional rowindexOrKey As Int64 = 0, Optional errorType As String = "")
        ' Unlike appendError, this does not create the response, so it must follow initRequest.
        If Not response.ContainsKey("warnings") Then
            response.Item("warnings") = New ArrayList
        End If
        Dim t As New ASObject
        Dim errors As ArrayList = CType(response.Item("warnings"), ArrayList)
        t.Add("message", message)
        t.Add("entity", entity)
        t.Add("rowIndex", rowindexOrKey)
        t.Add("errorType", errorType)

        errors.Add(t)
    End Sub

    Public Sub addTable(tbl As DataTable, Optional tableName As String = "table")
        ' Add refuses a name already present, so each table name can be used once per request.
        data.Add(tableName, tbl)
    End Sub

    Public ReadOnly Property errorsExist As Boolean
        Get
            If response.ContainsKey("errors") Then
                Dim errors As ArrayList = CType(response.Item("errors"), ArrayList)
                If Not IsNothing(errors) Then
                    If errors.Count > 0 Then
                        Return True
                    End If
                End If
            End If
            Return False
        End Get

    End Property

    Public Function errorsExistForEntity(entity As String) As Boolean
        If response.ContainsKey("errors") Then
            Dim errors As ArrayList = CType(response.Item("errors"), ArrayList)
            If Not IsNothing(errors) Then
                Dim arErrors As Array = errors.ToArray
                Dim t As ASObject
                For i As Int64 = 0 To arErrors.Length - 1
                    t = CType(arErrors(i), ASObject)
                    ' Entity names are compared as late-bound values, and the first match ends the
                    ' scan.
                    If t.Item("entity") = entity Then
                        Return True
                    End If
                Next
            End If

        End If
        Return False
    End Function

    Public Function getErrorsForEntity(entity As String) As Array
        Dim errorAr As New ArrayList
        If response.ContainsKey("errors") Then
            Dim errors As ArrayList = CType(response.Item("errors"), ArrayList)
            If Not IsNothing(errors) Then
                Dim arErrors As Array = errors.ToArray

                Dim t As ASObject
                For i As Int64 = 0 To arErrors.Length - 1
                    t = CType(arErrors(i), ASObject)
                    If t.Item("entity") = entity Then
                        errorAr.Add(t)

                    End If
                Next
            End If

        End If
        Return errorAr.ToArray
    End Function

    Protected Sub addIdentity(identity As Int64)
        response("identity") = identity
    End Sub

    ''' <summary>
    ''' Reads an output parameter from the last command run on l, so it must follow the procedure
    ''' that set it; the value is also written to response("identity").
    ''' </summary>
    Protected Function addIdentity(Optional paramName As String = "@oIdentity") As Int64
        'uses l connection
        Dim i As Int64 = l.GetIdentity(paramName)
        addIdentity(i)
        Return i
    End Function

    Protected Function setResponse() As ASObject
        ' Stamps serverDuration and closes any open log entry, so it belongs as the handler's
        ' final call.
        setEndTime()
        Return response
    End Function

End Class
End Namespace

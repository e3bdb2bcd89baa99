' Checks each project/task coding row against an external HTTP service that answers in JSON, and
' records the result per row. ValidateProjectTasks first reads the service URL, person number and
' an optional expenditure item date from sptCBParamsGet. It then walks the list from
' sptCBCodePercentGetTMList, calls ValidateProjectTaskExternalJSON for each row and stores the
' returned text through sptCBCodePercentSetValidation. That text is "OK" or an HTML fragment with
' the error and the inputs used. A failed service call becomes that row's text, while any other
' exception stops the loop and is logged with ForceWrite.
Imports System
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient

Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Framework.Converters

Namespace Support
    Public Class ProjectValidationPRIVEBEX
        Private d As DAL
        Private u As New Utilities

        Private loggingActive As Boolean = False

        Public Sub New(ByVal sConn As String, ByVal loggingActive As Boolean)

            d = New DAL(sConn)
            Me.loggingActive = loggingActive

        End Sub

        Public Sub ValidateProjectTasks()

            Dim r As DataRow
            Dim cbCodePercentKey As Long
            Dim sProjectNumber As String
            Dim sTaskNumber As String
            Dim sNonLaborResource As String
            Dim sExpenditureType As String
            Dim sWoNo As String = ""
            Dim sDateEntered As String
            Dim sValidate As String = Now.ToShortDateString
            Dim sURL As String = ""
            Dim sPersonNumber As String = ""
            Dim sErrorMessage As String

            Try

                d.RemoveParameters()
                d.AddParameter("@CompanyKey", System.DBNull.Value, 0, 0)
                r = d.ExecuteDataRow(CommandType.StoredProcedure, "sptCBParamsGet")

                If d.Populated Then
                    sURL = u.OverrideNull(r("URL"), "")
                    sPersonNumber = u.OverrideNull(r("PersonNumber"), "")
                    sDateEntered = u.OverrideNull(r("ExpenditureItemDate"), "")
                    ' sValidate is converted implicitly to the DateTime parameter below, so text
                    ' that cannot be read as a date throws and ends the whole run through the
                    ' outer Catch.
                    If sDateEntered.Length > 0 Then sValidate = u.OverrideNull(r("ExpenditureItemDate"), "")
                End If


                d.RemoveParameters()
                Dim dv As DataView = d.ExecuteDataView(CommandType.StoredProcedure, "sptCBCodePercentGetTMList")
                For Each rowView As DataRowView In dv

                    cbCodePercentKey = u.OverrideNull(rowView("CBCodePercentKey"), 0L)
                    sProjectNumber = u.OverrideNull(rowView("ProjectNumber"), "")
                    sTaskNumber = u.OverrideNull(rowView("TaskNumber"), "")
                    sNonLaborResource = u.OverrideNull(rowView("NonLaborResource"), "")
                    sExpenditureType = u.OverrideNull(rowView("ExpenditureType"), "")

                    ' Task ID and work order number are always sent empty from this loop.
                    sErrorMessage = ValidateProjectTaskExternalJSON(sURL, sProjectNumber, u.URLSafe(sTaskNumber), "", sWoNo, sExpenditureType, sValidate, sPersonNumber, sNonLaborResource)

                    ' Clearing first keeps the previous row's key and message from being resent.
                    d.RemoveParameters()
                    d.AddParameter("@CBCodePercentKey", cbCodePercentKey, 0, 0)
                    d.AddParameter("@ValidationError", sErrorMessage, 0, 0)
                    d.ExecNonQuery(CommandType.StoredProcedure, "sptCBCodePercentSetValidation")

                Next

            Catch ex As Exception

                LogMessage(ex.Message & ex.StackTrace, True)

            End Try

        End Sub


        Public Function ValidateProjectTaskExternalJSON(ByVal sURL As String, ByVal sProjectNumber As String, ByVal sTaskNumber As String, ByVal sTaskID As String, ByVal sWoNo As String, ByVal sExpenditureType As String, ByVal ExpenditureItemDate As DateTime, ByVal sPersonNumber As String, ByVal sNonLaborResource As String) As String

            Dim sError As String

            Dim d As DateTime
            d = ExpenditureItemDate
            Dim error_message As String
            Dim error_message_code As String
            ' The debug block lists every input and is appended to each error result, so the
            ' stored message shows what was sent.
            Dim sDebugInfo As String = "<br><b>Input Parameters used are:</b><br>"
            sDebugInfo = sDebugInfo & "URL=" & sURL & "<br>"
            sDebugInfo = sDebugInfo & "Project Number=" & sProjectNumber & "<br>"
            sDebugInfo = sDebugInfo & "Task Number=" & sTaskNumber & "<br>"
            sDebugInfo = sDebugInfo & "Task ID=" & sTaskID & "<br>"
            sDebugInfo = sDebugInfo & "WoNo=" & sWoNo & "<br>"
            sDebugInfo = sDebugInfo & "Expenditure Type=" & sExpenditureType & "<br>"
            sDebugInfo = sDebugInfo & "Expenditure Item Date=" & ExpenditureItemDate.ToString("dd-MMM-yyyy") & "<br>"
            sDebugInfo = sDebugInfo & "Person Number=" & sPersonNumber & "<br>"
            sDebugInfo = sDebugInfo & "NLR=" & sNonLaborResource


            Dim serializer As New WJsonSerializer()
            Dim oJsonRoot As ASObject

            ' Each value is URL-encoded except the date, whose digits, hyphens and English month
            ' abbreviation need no escaping.
            Dim sQuery As String = "projectNumber=" & System.Web.HttpUtility.UrlEncode(sProjectNumber)
            sQuery += "&taskNumber=" & System.Web.HttpUtility.UrlEncode(sTaskNumber)
            sQuery += "&taskId=" & System.Web.HttpUtility.UrlEncode(sTaskID)
            sQuery += "&workOrderNumber=" & System.Web.HttpUtility.UrlEncode(sWoNo)
            sQuery += "&expenditureType=" & System.Web.HttpUtility.UrlEncode(sExpenditureType)
            ' The MMM month abbreviation uses the invariant culture.
            sQuery += "&expenditureItemDate=" & ExpenditureItemDate.ToString("dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)
            sQuery += "&personNumber=" & System.Web.HttpUtility.UrlEncode(sPersonNumber)
            sQuery += "&nonLaborResource=" & System.Web.HttpUtility.UrlEncode(sNonLaborResource)
            sQuery += "&infoNeeded=Y"


            Try

                ' An exception from the request or the deserializer lands in the Catch and becomes
                ' the returned error text.
                oJsonRoot = serializer.DeserializeObject(Framework.HTTPService.Send(sURL & "?" & sQuery, "", Framework.HTTPService.HTTPMethod.HTTP_GET, "application/xml; charset=utf8", "", False, "", "", False, True, True, True))
                ' Logged without ForceWrite, so this appears only when logging is enabled and only
                ' after a response was deserialized.
                LogMessage("json call: " & sURL & "?" & sQuery)

                ' A true "valid" gives "OK". Otherwise the code and message are read from a nested
                ' "error" object when present, else from the root, each defaulting to blank.
                If oJsonRoot("valid") Then
                    sError = "OK"
                Else
                    If IsNothing(oJsonRoot("error")) Then

                        error_message = u.OverrideBlank(oJsonRoot("errorMessage"), "")
                        error_message_code = u.OverrideBlank(oJsonRoot("errorMessageCode"), "")
                        sError = "<br>Error Code: " & error_message_code & "<br>Error: " & error_message & sDebugInfo

                    Else

                        error_message = u.OverrideBlank(oJsonRoot("error")("errorMessage"), "")
                        error_message_code = u.OverrideBlank(oJsonRoot("error")("errorMessageCode"), "")
                        sError = "<br>Error Code: " & error_message_code & "<br>Error: " & error_message & sDebugInfo

                    End If
                End If
            Catch ex As Exception

                error_message = ex.Message

                ' Exceptions yield this wording with the exception text and no error code, unlike
                ' service-reported errors.
                sError = "The Project/Task numbers could not be validated.<br>Error: " & error_message & sDebugInfo

            End Try

            Return sError

        End Function


        Public Sub LogMessage(ByVal ms As String, Optional ByVal ForceWrite As Boolean = False)

            Try

                ' Writes when AllLogging.txt exists, when forced, or when logging was enabled;
                ' write errors are swallowed.
                If u.FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & "AllLogging.txt") Or ForceWrite Or loggingActive = True Then
                    Dim sw As New System.IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase() & "MessagesProjectRollup.txt", True)

                    sw.WriteLine(ms)
                    sw.Close()

                    sw = Nothing

                End If

            Catch ex As Exception

            End Try

        End Sub


    End Class
End Namespace

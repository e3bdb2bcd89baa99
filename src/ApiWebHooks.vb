' Drains a queue of entity changes and delivers each one to its subscriber's webhook URL. process
' reads the queue through sptApiQueueGetList. For inserts and updates, getData fetches the
' entity's current JSON from the site's own REST API and sendData posts it. For deletes,
' SendDeletedRow posts a small key-only payload. A delivered row is archived, a failed one goes to
' updateAttempts, and a row already at 10 or more attempts is archived with the exceeded flag
' instead of being sent. The DAL instance d and the Utilities instance u are shared by all
' methods, so parameters are cleared before each command and u's recorded errors are cleared
' before each row.
Imports System
Imports System.IO
Imports System.Text
Imports System.Web
Imports WelneLio.Support
Imports WelneLio.Framework
Imports WelneLio.Framework.Converters
Imports Newtonsoft.Json.Linq
Imports com.TheSilentGroup.Fluorine


Public Class ApiWebHooks

    ''' <summary>
    ''' Shared by every query here; each method clears its parameters first because the previous
    ''' command leaves its parameters attached.
    ''' </summary>
    Private d As Support.DAL
    ''' <summary>
    ''' Besides its helpers, its recorded error list is how failed httpPostXML calls are detected,
    ''' so it carries state from one call to the next.
    ''' </summary>
    Private u As New Support.Utilities
    Private s As New Framework.DBSession
    Private siteID As String = ""
    Private msConn As String
    Private ftpManager As String

    Private publicSiteUrl As String = ""

    'current version
    Private Const CURRENT_VERSION As String = "beta1"

    ''' <summary>
    ''' Set from the Config in process; LogMessage writes when this is True, when AllLogging.txt
    ''' exists in the application folder, or when ForceWrite is passed.
    ''' </summary>
    Private loggingActive As Boolean = False

    Public Sub New(sConn As String)
        d = New DAL(sConn)
        u = New Utilities
    End Sub

    Public Sub process(ByVal obSettings As Config)

        ' loggingActive is only assigned below, so this first line is written under the previous
        ' run's setting (False on a new instance) unless AllLogging.txt exists.
        LogMessage("start processing ---------------------- " & Now.ToString)

        'set public url
        publicSiteUrl = obSettings.WebPublicSiteAddress
        loggingActive = obSettings.loggingActive

        ' Clears parameters left by the last archive or attempts call of a previous run, which
        ' would otherwise be sent along with the list procedure.
        d.RemoveParameters()

        LogMessage("public site url: " & publicSiteUrl)

        Dim dt As DataTable = d.ExecuteDataTable("sptApiQueueGetList")

        LogMessage("records to process: " & dt.Rows.Count)

        Dim action As String

        For Each row As DataRow In dt.Rows
            ' Errors left by the previous row's calls are cleared so they are not counted against
            ' this row.
            u.ErrorClearAll()
            ' Action is compared in upper case; a row with any other action is not touched in this
            ' pass.
            action = u.OverrideBlank(row("Action")).ToUpper()

            If action = "U" OrElse action = "I" Then

                'update or insert

                If u.OverrideBlank(row("Attempts"), 0) >= 10 Then
                    ' A blank Attempts counts as 0. With Attempts 9 the row gets one more try;
                    ' with 10 it is archived with ExceededAttempts set and is not sent.
                    archiveData(row, True)
                Else
                    ' getData runs first. Nothing from it makes sendData return False, so the row
                    ' is retried, while "" makes it return True, so the row is archived without
                    ' posting.
                    If sendData(row, getData(row)) Then
                        'success
                        archiveData(row)
                    Else
                        updateAttempts(row)
                    End If
                End If

            ElseIf action = "D" Then

                If u.OverrideBlank(row("Attempts"), 0) >= 10 Then
                    archiveData(row, True)
                Else
                    ' Deleted entities cannot be fetched, so no getData call is made here.
                    If SendDeletedRow(row) Then
                        'success
                        archiveData(row)
                    Else
                        updateAttempts(row)
                    End If
                End If

            End If

        Next

        LogMessage("done processing ---------------------- " & Now.ToString() & vbCrLf & vbCrLf)

    End Sub

    ''' <summary>
    ''' Returns the payload to post: JSON fetched from the site's API, self-built JSON for
    ''' tbrainlog, "" for an unlisted entity or a missing brain log row, and Nothing when a
    ''' status-update fetch fails. Entity matching is case-insensitive, so "tTask" selects the ttask
    ''' case.
    ''' </summary>
    Private Function getData(dr As DataRow) As String

        Dim res As New ASObject
        Dim eventType As String = ""
        Dim pk As String

        Dim oHead As New ASObject
        Dim isStatusUpdate As Boolean = False
        ' The queue row's tokens authenticate the GET against the site's own API.
        oHead.Add("APIAccessToken", dr("APIAccessToken"))
        oHead.Add("UserToken", dr("UserToken"))
        'header
        oHead.Add("x-windu", "<x-windu-token>")

        ' Example: for a tLead row whose hook URL is not a Zapier one, the URL becomes the base
        ' from u.EndsWith(publicSiteUrl, "/") plus "api/beta1/opportunities?opportunityKey=", and
        ' the encoded key is appended below. Zapier hook URLs get isZap=1 for the first five
        ' entities only.
        Select Case u.OverrideBlank(dr("Entity")).ToLower()
            Case "tactivity"
                If dr("url").contains("zapier.com") Then
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/activities?isZap=1&activityKey="
                Else
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/activities?activityKey="
                End If
            Case "tcompany"
                If dr("url").contains("zapier.com") Then
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/companies?isZap=1&companyKey="
                Else
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/companies?companyKey="
                End If
            Case "tlead"
                If dr("url").contains("zapier.com") Then
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/opportunities?isZap=1&opportunityKey="
                Else
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/opportunities?opportunityKey="
                End If
            Case "tuser"
                If dr("url").contains("zapier.com") Then
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/contacts?isZap=1&contactKey="
                Else
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/contacts?contactKey="
                End If
            Case "tuserlead"
                If dr("url").contains("zapier.com") Then
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/leads?isZap=1&userLeadKey="
                Else
                    eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/leads?userLeadKey="
                End If

            Case "tproject"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/projects?projectKey="

            ' Uses the same project URL as tproject, but the flag below makes the response get
            ' AdditionalJson merged into it.
            Case "tproject_status_update"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/projects?projectKey="
                isStatusUpdate = True

            ' The four task variants fetch the same task resource with its task users; only the
            ' queued Entity value differs.
            Case "ttask"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/tasks?IncludeTaskUser=true&taskKey="

            Case "ttask_completedate"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/tasks?IncludeTaskUser=true&taskKey="

            Case "ttask_status"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/tasks?IncludeTaskUser=true&taskKey="

            Case "ttaskuser"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/tasks?IncludeTaskUser=true&taskKey="

            Case "ttodo"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/todos?todoKey="

            Case "tdiary"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/conversations?conversationKey="

            Case "tprojectteam"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/projectteams?projectTeamKey="

            Case "tapinotification"
                eventType = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/notifications?notificationKey="

            Case "tbrainlog"

                Dim oReqLogs As New ASObject

                ' The id uses the current UTC time converted to text in the current culture's date
                ' format.
                oReqLogs.Item("logid") = "tl-" & Now.ToUniversalTime()
                oReqLogs.Item("event") = "trainerLog"

                Dim brainLogData As New ASObject
                Dim oSerializer As New WelneLio.Framework.Converters.WJsonSerializer

                ' Clears parameters left from the process loop so only brainLogKey is bound to the
                ' query.
                d.RemoveParameters()
                d.AddParameter("brainLogKey", dr("EntityKey"))

                Dim sSQL As String
                sSQL = "SELECT LoggedUserName,BrainUserName,DateOfLogin,IssueNumber,Message"
                sSQL &= " FROM tBrainLog (nolock)"
                sSQL &= " WHERE BrainLogKey = @brainLogKey"
                Dim brainLogTable As DataRow = d.ExecuteDataRow(CommandType.Text, sSQL)
                ' A missing brain log row yields "", which sendData treats as nothing to send, so
                ' the queue row is archived.
                If brainLogTable Is Nothing Then Return ""

                brainLogData("LoggedUserName") = brainLogTable("LoggedUserName")
                brainLogData("BrainUserName") = brainLogTable("BrainUserName")
                brainLogData("DateOfLogin") = brainLogTable("DateOfLogin")
                brainLogData("IssueNumber") = brainLogTable("IssueNumber")
                brainLogData("Message") = brainLogTable("Message")
                'Trainer Log save
                oReqLogs.Add("data", brainLogData)

                ' Returned directly, so the encrypted-key fetch below is skipped for this entity.
                Return oSerializer.SerializeASObject(oReqLogs, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")
        End Select

        If eventType.Length > 0 Then

            ' EntityKey is encrypted, UTF-8 encoded and made URL-safe by UrlTokenEncode before it
            ' is appended to the query string; Encrypt below produces the same form for
            ' SendDeletedRow.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(u.Encrypt(CStr(dr("EntityKey")), True, True))
            Dim sResponse As String
            Dim jsonResponse As New JObject
            Dim jsonData As New JObject

            If isStatusUpdate = True Then
                ' If the fetch, the parse or the merge fails, the exception is logged and Nothing
                ' is returned, so the row is retried.
                Try
                    sResponse = u.httpPostXML(eventType & HttpServerUtility.UrlTokenEncode(bytes), "", 180000, "GET", "application/json", oHead)
                    jsonResponse = JObject.Parse(sResponse)
                    ' jsonData is the child token inside jsonResponse, not a copy, so the merge
                    ' below changes the document that is returned whole.
                    jsonData = CType(jsonResponse("data"), JObject)


                    If Len(u.OverrideBlank(dr("AdditionalJson"))) > 0 Then

                        Dim jsonAdditional As JObject = JObject.Parse(CStr(dr("AdditionalJson")))

                        For Each prop As JProperty In jsonAdditional.Properties()
                            ' An AdditionalJson key that repeats a key in data replaces that value.
                            jsonData(prop.Name) = prop.Value
                        Next

                    End If

                Catch ex As Exception
                    LogMessage("Get Data Exception")
                    LogMessage(ex.Message)
                    Return Nothing
                End Try

                Return jsonResponse.ToString()

            Else
                ' Errors this GET records on u are still present when sendData checks ErrorCount,
                ' because nothing clears them in between, so the row is then treated as failed.
                Return u.httpPostXML(eventType & HttpServerUtility.UrlTokenEncode(bytes), "", 180000, "GET", "application/json", oHead)
            End If


        Else

            ' An unlisted entity produces "", which sendData archives without posting.
            Return ""

        End If

    End Function

    ''' <summary>
    ''' Posts a one-element JSON array with the deleted entity's encrypted key, plus number and name
    ''' for projects, directly to the hook URL. An entity not listed here posts an empty object.
    ''' True means delivered; False leads to updateAttempts.
    ''' </summary>
    Private Function SendDeletedRow(dr As DataRow) As Boolean

        Dim res As New ASObject
        Dim eventType As String

        Try
            Select Case u.OverrideBlank(dr("Entity")).ToLower()

                Case "ttaskuser"
                    res.Add("TaskUserKey", Encrypt(CStr(dr("EntityKey"))))

                Case "ttask"
                    res.Add("TaskKey", Encrypt(CStr(dr("EntityKey"))))

                Case "tproject"
                    res.Add("ProjectKey", Encrypt(CStr(dr("EntityKey"))))
                    res.Add("ProjectNumber", dr("ProjectNumber"))
                    res.Add("ProjectName", dr("ProjectName"))

                Case "ttodo"
                    res.Add("TodoKey", Encrypt(CStr(dr("EntityKey"))))

                Case "tdiary"
                    res.Add("DiaryKey", Encrypt(CStr(dr("EntityKey"))))

                Case "tprojectteam"
                    res.Add("ProjectTeamKey", Encrypt(CStr(dr("EntityKey"))))

            End Select

            Dim oSerializer As New WJsonSerializer
            Dim data As String

            data = oSerializer.SerializeASObject(res, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")

            ' The response text is ignored; success is judged only from errors recorded on u.
            u.httpPostXML(CStr(dr("url")), "[" & data & "]", 180000, "POST", "application/json", Nothing)
            ' An exception or errors recorded on the shared Utilities instance lead to a retry.
            ' The errors are cleared so later rows are not marked as failed.
            If u.ErrorCount > 0 Then
                LogMessage("Error Count greater than 0")
                LogMessage(u.ErrorGetHTML(True))
                u.ErrorClearAll()
                Return False
            End If
            Return True

        Catch ex As Exception
            ' Exceptions return False without logging, so the row is retried silently.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends the row's identifying columns to sptApiQueueArchive. process calls it after a
    ''' successful delivery and, with exceededAttempts True, for rows given up at 10 attempts.
    ''' </summary>
    Private Sub archiveData(dr As DataRow, Optional ByVal exceededAttempts As Boolean = False)

        d.RemoveParameters()
        d.AddParameter("@CompanyKey", dr("CompanyKey"))
        d.AddParameter("@Entity", dr("Entity"))
        d.AddParameter("@EntityKey", dr("EntityKey"))
        d.AddParameter("@Action", dr("Action"))
        d.AddParameter("@ActionDate", dr("ActionDate"))
        d.AddParameter("@TargetUrl", dr("Url"))
        d.AddParameter("@ApiHookKey", dr("ApiHookKey"))
        d.AddParameter("@ExceededAttempts", u.BoolToDB(exceededAttempts))
        d.ExecNonQuery("sptApiQueueArchive")

    End Sub

    ''' <summary>
    ''' Called after a failed delivery with the identifying columns, without ActionDate or Url.
    ''' Exceptions are logged and swallowed so process continues with the next row.
    ''' </summary>
    Private Sub updateAttempts(dr As DataRow)

        Try
            d.RemoveParameters()
            d.AddParameter("CompanyKey", dr("CompanyKey"))
            d.AddParameter("Entity", dr("Entity"))
            d.AddParameter("EntityKey", dr("EntityKey"))
            d.AddParameter("Action", dr("Action"))
            d.AddParameter("ApiHookKey", dr("ApiHookKey"))
            d.ExecNonQuery("sptApiQueueUpdateAttempts")

        Catch ex As Exception
            LogMessage("Update Attempts Data Exception")
            LogMessage(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the row may be archived: after a clean post, or when data is "" (nothing
    ''' to send). Returns False for Nothing, for recorded errors or for an exception, so the row is
    ''' retried.
    ''' </summary>
    Private Function sendData(dr As DataRow, data As String) As Boolean

        Try

            Dim res As String = ""

            If data Is Nothing Then Return False

            If data.Length = 0 Then
                ' Ignore. The entity key has been deleted
                LogMessage("---------DATA IS EMPTY ... check if key got deleted.  Nothing to send --- ")
                Return True
            End If

            ' Posts the JSON fetched by getData unchanged to the subscriber's URL; the returned
            ' text is logged and checked for a removed Zapier hook below.
            res = u.httpPostXML(CStr(dr("Url")), data, 180000, "POST", "application/json", Nothing)

            LogMessage("---------RESULT FOR URL --- " & dr("Url"))
            LogMessage(res)

            ' A failed post shows up as errors recorded on the shared Utilities instance. process
            ' clears them before each row so that one row's failure does not mark later rows as failed.
            If u.ErrorCount > 0 Then
                LogMessage("Error Count greater than 0")
                LogMessage(u.ErrorGetHTML(True))
                u.ErrorClearAll()
                Return False
            End If

            'REMOVE HOOKS SECTION (ONLY ZAPIER FOR NOW)
            If u.OverrideBlank(dr("Url")).Contains("zapier.com") Then

                ' Reached only when no errors were recorded on u. The text is compared exactly, so
                ' any other wording or status is not treated as a removed hook.
                If res = "The remote server returned an error: (410) Gone." Then
                    'Remove hook as it no longer exists on the platform

                    Dim oHead As New ASObject
                    oHead.Add("APIAccessToken", dr("APIAccessToken"))
                    oHead.Add("UserToken", dr("UserToken"))

                    Dim url As String = u.EndsWith(publicSiteUrl, "/") & "api/" & CURRENT_VERSION & "/hooks/"

                    If url.Length > 0 Then

                        Dim bytes As Byte() = Encoding.UTF8.GetBytes(u.Encrypt(CStr(dr("ApiHookKey")), True, True))
                        ' Deletes the hook record through the site API with the same tokens and
                        ' key encoding as getData; its result is ignored and the row still counts
                        ' as delivered.
                        u.httpPostXML(url & HttpServerUtility.UrlTokenEncode(bytes), "", 180000, "DELETE", "application/json", oHead)

                    End If

                End If

            End If

            Return True

        Catch ex As Exception

            LogMessage("Send Data Exception")
            LogMessage(ex.Message)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses its own Utilities instance, which shadows the field, so errors it records never reach
    ''' the shared list. A blank or empty value yields "" instead of an encrypted token.
    ''' </summary>
    Private Function Encrypt(val As String) As String

        Dim u As New Utilities

        If u.OverrideBlank(val).Length > 0 Then

            Dim bytes As Byte() = Encoding.UTF8.GetBytes(u.Encrypt(val, True, True))
            Return HttpServerUtility.UrlTokenEncode(bytes)

        Else

            Return ""

        End If

    End Function

    Public Sub LogMessage(ByVal sMessage As String, Optional ByVal ForceWrite As Boolean = False)
        'use for logging
        Dim swr As StreamWriter

        ' Any failure to write is swallowed so logging cannot interrupt queue processing.
        Try

            ' Or evaluates all three operands, so the file check runs on every call even when
            ' logging is already on.
            If u.FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Or loggingActive = True Then

                ' The file is opened in append mode and closed after each line, so every call
                ' reopens it.
                swr = New StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesApiWebHooks.txt", True)
                swr.WriteLine(sMessage)
                swr.Close()
                swr = Nothing

            End If

        Catch ex As Exception
        End Try

    End Sub

End Class

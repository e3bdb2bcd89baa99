' Syncs the application's marketing data with the Emma REST API: it reads mailings and their
' bounce, opt-out, click and open responses, creates and renames groups, sets group membership,
' adds, updates and deletes members, and creates custom fields. Each public method first loads
' mailingSetup if it is still Nothing, then takes the SystemID, UserID and Password from it. It
' calls HTTPService.Send, directly or through sendToEmma, with most calls behind an underTheshold
' check. Each request raises emmaRequestCounter, and the JSON reply is parsed into ASObject trees
' whose list payload sits under "array". getCampaigns builds the MailingName, MailingID and
' MailingDate items that processCampaigns reads, and member ids returned by the service are
' written back to tUser or tUserLead rows.
Imports Newtonsoft.Json
Imports nsoftware.IPWorksSSL
Imports WelneLio.Framework.Converters
Imports com.TheSilentGroup.Fluorine

Namespace Framework.EmailMarketing
    Public Class EmmaJSON
        Inherits EmailMarketingBase

        ''' <summary>
        ''' Base of every request URL; each path appends the account SystemID and a resource, as in
        ''' HOST_URL &amp; "/" &amp; accountID &amp; "/mailings".
        ''' </summary>
        Private HOST_URL As String = "https://api.e2ma.net"
        Private HOST_SSL As Boolean = True
        Private HOST_PORT As Integer = 443

        ''' <summary>
        ''' Sets emmaRequestCounter to zero for this instance and loads mailingSetup if it is still
        ''' Nothing; the public methods repeat that check, so a setup still missing here is loaded
        ''' again on their first call.
        ''' </summary>
        Sub New(ByVal dataAccess As WelneLio.Support.DAL, ByVal compKey As Long, ByVal uKey As Long, ByVal app As String)
            l = dataAccess
            m = New WelneLio.Support.Utilities
            companyKey = compKey
            userKey = uKey
            application = app
            emmaRequestCounter = 0

            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If

        End Sub


#Region "REPORTING"
        ''' <summary>
        ''' Runs each response step that mailingSetup turns on with a value of 1, in a fixed order:
        ''' bounce/opt-out activity, remove, delete, deactivate, then clicks, then opens. data is
        ''' one item of the shape getCampaigns builds, so MailingID, MailingName and MailingDate are
        ''' read from it. A failure in a bounce step is rethrown with the flag name as prefix, e.g.
        ''' "BBDelete: ...", and the later steps do not run.
        ''' </summary>
        Public Overrides Sub processCampaigns(ByVal data As Object)
            Dim accountID As String
            Dim serializer As New WJsonSerializer
            Dim response As String = ""
            Dim responseData As New com.TheSilentGroup.Fluorine.ASObject

            Dim earlyBirdStop As Boolean = False

            Try
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                accountID = mailingSetup("SystemID")
                ' Clearing both caches makes processBBOO download bounces and opt-outs afresh for
                ' this mailing, while the bounce steps below still share that one download.
                responseBB = Nothing : responseOO = Nothing
                If m.OverrideBlank(mailingSetup("AddActivityForBB"), 0) = 1 Then
                    Try
                        ' A mailing with no date gets no activity and no bounce processing in this
                        ' step; the remove, delete and deactivate steps below do not check the
                        ' date.
                        If data("MailingDate") <> Date.MinValue Then
                            ' activityKey is a shared field that processBBOO passes on to
                            ' processResponse, so the later bounce steps reuse the key set here,
                            ' or whatever key an earlier call left when this step is off.
                            activityKey = addActivity("Bounce Backs / OptOuts For " + data("MailingName"), CDate(data("MailingDate")))
                            processBBOO(accountID, data("MailingID"), "")
                        End If
                    Catch ex As Exception
                        Throw New Exception("AddActivityForBB: " & ex.Message)
                    End Try
                End If

                If m.OverrideBlank(mailingSetup("BBRemoveFromLists"), 0) = 1 Then
                    Try
                        processBBOO(accountID, data("MailingID"), "remove")
                    Catch ex As Exception
                        Throw New Exception("BBRemoveFromLists: " & ex.Message)
                    End Try
                End If

                If m.OverrideBlank(mailingSetup("BBDelete"), 0) = 1 Then
                    Try
                        processBBOO(accountID, data("MailingID"), "delete")
                    Catch ex As Exception
                        Throw New Exception("BBDelete: " & ex.Message)
                    End Try
                End If

                If m.OverrideBlank(mailingSetup("BBDeactivate"), 0) = 1 Then
                    Try
                        processBBOO(accountID, data("MailingID"), "deactivate")
                    Catch ex As Exception
                        Throw New Exception("BBDeactivate: " & ex.Message)
                    End Try
                End If

                If m.OverrideBlank(mailingSetup("AddActivityForClick"), 0) = 1 Then

                    ' When underTheshold is false no request is made, response stays "" and the
                    ' click step is skipped without an error.
                    If underTheshold() Then
                        LogMessage("----Get Clicks----", False)
                        LogMessage("StartTime: " & startTime, False)
                        LogMessage("Now: " & Now, False)
                        LogMessage("counter: " & emmaRequestCounter, False)
                        ' Goes through sendToEmma, so a rate-limit error is retried after a pause,
                        ' unlike the direct HTTPService.Send calls elsewhere.
                        response = sendToEmma(HOST_URL & "/" & accountID & "/response/" & data("MailingID") & "/clicks", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", mailingSetup("UserID"), mailingSetup("Password"))
                    End If

                    If response.Length > 0 Then
                        responseData = serializer.DeserializeObject(response)
                    End If
                    ' The Length test comes first so responseData is only indexed after it was
                    ' filled from a nonempty reply.
                    If response.Length > 0 AndAlso responseData("array").length > 0 Then
                        If data("MailingDate") <> Date.MinValue Then
                            ' A value of 0 records all clicks under one activity created here; any
                            ' other value leaves activityKey as it is and sets earlyBirdStop to
                            ' True for processResponse.
                            If m.OverrideBlank(mailingSetup("AddActivityForEachClick"), 0) = 0 Then
                                activityKey = addActivity("Click For " & data("MailingName"), CDate(data("MailingDate")))
                            Else
                                earlyBirdStop = True
                            End If
                            processResponse(responseData("array"), RESPONSE_TYPE_CLICK, "", activityKey, earlyBirdStop, data)
                        End If
                    End If

                End If

                If m.OverrideBlank(mailingSetup("AddActivityForOpens"), 0) = 1 Then
                    ' Cleared so that the clicks reply from above is not parsed again when this
                    ' request is skipped.
                    response = ""

                    If underTheshold() Then
                        LogMessage("----Get Opens----", False)
                        LogMessage("StartTime: " & startTime, False)
                        LogMessage("Now: " & Now, False)
                        LogMessage("counter: " & emmaRequestCounter, False)
                        response = sendToEmma(HOST_URL & "/" & accountID & "/response/" & data("MailingID") & "/opens", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", mailingSetup("UserID"), mailingSetup("Password"))
                    End If

                    If response.Length > 0 Then
                        responseData = serializer.DeserializeObject(response)
                    End If
                    If response.Length > 0 AndAlso responseData("array").length > 0 Then
                        If data("MailingDate") <> Date.MinValue Then
                            ' Opens always get one activity per mailing; there is no per-open
                            ' option as there is for clicks.
                            activityKey = addActivity("Opened Email For " & data("MailingName"), CDate(data("MailingDate")))
                            ' Unlike clicks, opens pass False for earlyBirdStop and Nothing
                            ' instead of the mailing data.
                            processResponse(responseData("array"), RESPONSE_TYPE_OPEN, "", activityKey, False, Nothing)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Rethrows as a plain Exception carrying only the message, so callers lose the
                ' original type and stack; the same pattern closes each public method.
                Throw New Exception(ex.Message)
            End Try

        End Sub


        Private responseBB As com.TheSilentGroup.Fluorine.ASObject
        Private responseOO As com.TheSilentGroup.Fluorine.ASObject

        ''' <summary>
        ''' Bounces and opt-outs are fetched once per mailing (processCampaigns clears them) and then
        ''' reused, so its up to four calls (activity, remove, delete, deactivate) share one download
        ''' each. A Nothing result leaves the cache empty, and the next call fetches again.
        ''' </summary>
        Private Sub processBBOO(ByVal accountID As Long, ByVal mailingID As String, ByVal action As String)
            If responseBB Is Nothing Then
                responseBB = New com.TheSilentGroup.Fluorine.ASObject
            End If
            If responseOO Is Nothing Then
                responseOO = New com.TheSilentGroup.Fluorine.ASObject
            End If

            ' A freshly created ASObject is empty, so Count = 0 means not fetched yet; a parsed
            ' reply holds its "array" entry, so Count is nonzero even when there are no bounces,
            ' and later calls reuse it.
            If responseBB.Count = 0 Then
                ' getBB can return Nothing; the block below is then skipped, and the Nothing check
                ' at the top creates an empty object on the next call, which prompts another
                ' fetch.
                responseBB = getBB(accountID, mailingID)
            End If
            If Not responseBB Is Nothing Then
                If responseBB("array").length > 0 Then
                    processResponse(responseBB("array"), RESPONSE_TYPE_BB, action, activityKey, False, Nothing)
                End If
            End If
            If responseOO.Count = 0 Then
                responseOO = getOO(accountID, mailingID)
            End If
            If Not responseOO Is Nothing Then
                If responseOO("array").length > 0 Then
                    processResponse(responseOO("array"), RESPONSE_TYPE_OO, action, activityKey, False, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Bounces are read from the mailing's deliveries endpoint. Returns Nothing when
        ''' underTheshold blocks the request or the reply is empty. There is no rate-limit retry
        ''' here as in sendToEmma, and the counter rises only after Send returns.
        ''' </summary>
        Private Function getBB(ByVal accountID As Long, ByVal mailingID As String) As com.TheSilentGroup.Fluorine.ASObject
            Dim responseString As String = ""
            Dim serializer As New WJsonSerializer
            If underTheshold() Then
                responseString = HTTPService.Send(HOST_URL & "/" & accountID & "/response/" & mailingID & "/deliveries", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", "", False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                emmaRequestCounter += 1
                If responseString.Length > 0 Then
                    Return serializer.DeserializeObject(responseString)
                End If
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Works like getBB, reading the mailing's optouts endpoint instead.
        ''' </summary>
        Private Function getOO(ByVal accountID As Long, ByVal mailingID As String) As com.TheSilentGroup.Fluorine.ASObject
            Dim responseString As String = ""
            Dim serializer As New WJsonSerializer
            If underTheshold() Then
                responseString = HTTPService.Send(HOST_URL & "/" & accountID & "/response/" & mailingID & "/optouts", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", "", False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                emmaRequestCounter += 1
                If responseString.Length > 0 Then
                    Return serializer.DeserializeObject(responseString)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Lists the account's mailings as a table keyed by mailing_id whose items carry
        ''' MailingName, MailingID and MailingDate, the shape processCampaigns reads. Returns
        ''' Nothing for a blank SystemID or an empty reply. This request is not gated by
        ''' underTheshold.
        ''' </summary>
        Public Overrides Function getCampaigns(ByVal data As Object) As com.TheSilentGroup.Fluorine.ASObject
            Try
                Dim responseFiltered As New com.TheSilentGroup.Fluorine.ASObject
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                Dim accountID As String = mailingSetup("SystemID")
                If accountID.Length > 0 Then
                    Dim serializer As New WJsonSerializer
                    Dim responseString As String = HTTPService.Send(HOST_URL & "/" & accountID & "/mailings", "", HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", "", False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                    emmaRequestCounter += 1
                    If responseString.Length > 0 Then
                        Dim responseData As com.TheSilentGroup.Fluorine.ASObject = serializer.DeserializeObject(responseString)

                        For Each d As com.TheSilentGroup.Fluorine.ASObject In responseData("array")
                            ' Mailings whose status is "x" are left out of the table.
                            If m.OverrideBlank(d("mailing_status")) <> "x" Then
                                Dim item As New com.TheSilentGroup.Fluorine.ASObject
                                item.Add("MailingName", d("name"))
                                item.Add("MailingID", d("mailing_id"))
                                If d("started_or_finished") Is Nothing Then
                                    item.Add("MailingDate", Nothing)
                                Else
                                    ' The "@D:" prefix is removed and each "T" becomes a space so
                                    ' CDate can parse the text; the parsed local time is then
                                    ' converted to UTC.
                                    item.Add("MailingDate", CDate(d("started_or_finished").Replace("@D:", "").Replace("T", " ")).ToUniversalTime())
                                End If
                                responseFiltered.Add(d("mailing_id"), item)
                                item = Nothing
                            End If
                        Next

                        Return responseFiltered
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

#End Region

#Region "Groups"

        ''' <summary>
        ''' Links a marketing list to a service group. Without an ExternalMarketingKey it looks for
        ''' a group whose name matches ListName ignoring case, creates one if none matches, then
        ''' stores the group id through sptMarketingListUpdateExternalKey and in
        ''' data("ExternalMarketingKey"). With a key already set it only renames the group through
        ''' updateGroups.
        ''' </summary>
        Public Overrides Sub createGroup(ByVal data As Object)
            Try
                Dim requestBody As New com.TheSilentGroup.Fluorine.ASObject
                Dim parameter As New com.TheSilentGroup.Fluorine.ASObject
                Dim externalKey As String
                Dim responseString As String
                Dim post As New com.TheSilentGroup.Fluorine.ASObject
                Dim serializer As New WJsonSerializer
                ' A one-element array because the POST body takes a list:
                ' {"groups":[{"group_name": ListName}]}.
                Dim parameterArray(0) As com.TheSilentGroup.Fluorine.ASObject
                Dim pushGroup As Boolean = False


                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If

                If m.OverrideBlank(data("ExternalMarketingKey"), 0) = 0 Then
                    Dim systemID As String = mailingSetup("SystemID")
                    If underTheshold() Then
                        responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups", , HTTPService.HTTPMethod.HTTP_GET, "application/json; charset=utf8", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                        emmaRequestCounter += 1
                    End If

                    If responseString Is Nothing Then Exit Sub
                    post = serializer.DeserializeObject(responseString)

                    ' The loop does not stop at a match, so if several groups share the name
                    ' ignoring case, the last one's member_group_id is kept.
                    For i As Integer = 0 To post("array").length - 1
                        If post("array")(i)("group_name").ToString.ToUpper = data("ListName").ToString.ToUpper Then
                            pushGroup = True
                            externalKey = post("array")(i)("member_group_id")
                        End If
                    Next

                    If Not pushGroup Then

                        parameter.Add("group_name", data("ListName"))
                        parameterArray.SetValue(parameter, 0)

                        requestBody.Add("groups", parameterArray)

                        Try
                            responseString = Nothing
                            If underTheshold() Then
                                responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups", serializer.SerializeASObject(requestBody, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_POST, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                                emmaRequestCounter += 1
                            End If
                            If responseString Is Nothing Then Exit Sub
                            post = serializer.DeserializeObject(responseString)
                            ' The reply holds one entry per created group; only one was sent, so
                            ' index 0 carries its id.
                            externalKey = post("array")(0)("member_group_id")
                        Catch ex As Exception
                            ' This service error is handed to updateGroups, which renames by key,
                            ' instead of being raised.
                            If ex.Message.Contains("The group id given is already mapped to an emma group. delete it to continue") Then
                                updateGroups(data)
                            Else
                                Throw New Exception(ex.Message)
                            End If
                        End Try

                    End If

                    l.RemoveParameters()
                    l.AddParameter("MarketingListKey", data("MarketingListKey"))
                    l.AddParameter("ExternalMarketingKey", externalKey)
                    l.ExecNonQuery("sptMarketingListUpdateExternalKey")

                    ' Writing the key back into data lets the same object go on to
                    ' addMembersToGroup, which builds its URL from this key.
                    data("ExternalMarketingKey") = externalKey


                Else
                    updateGroups(data)
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Renames the group whose id is in ExternalMarketingKey to ListName with a PUT of
        ''' {"group_name": ...}. The reply is not read, so success means only that Send did not
        ''' throw.
        ''' </summary>
        Public Overrides Sub updateGroups(ByVal data As Object)
            Try
                Dim responseString As String
                Dim serializer As New WJsonSerializer
                Dim parameterArray(0) As com.TheSilentGroup.Fluorine.ASObject
                Dim requestBody As New com.TheSilentGroup.Fluorine.ASObject
                Dim parameter As New com.TheSilentGroup.Fluorine.ASObject

                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                Dim systemID As String = mailingSetup("SystemID")
                Dim marketingKey As String = data("ExternalMarketingKey")
                parameter.Add("group_name", data("ListName"))
                If underTheshold() Then
                    responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups/" & marketingKey, serializer.SerializeASObject(parameter, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                    emmaRequestCounter += 1
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub


        ''' <summary>
        ''' Puts the members that generateMemberListPagination returns for this list, called once
        ''' with 0 and 40000, into the group in one PUT, and sends nothing when that list is empty.
        ''' removeMembersFromGroup then runs on every call, even when nothing was added.
        ''' </summary>
        Public Overrides Sub addMembersToGroup(ByVal data As Object)
            Try
                Dim requestBody As New com.TheSilentGroup.Fluorine.ASObject
                Dim responseString As String
                Dim serializer As New WJsonSerializer

                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                Dim systemID As String = mailingSetup("SystemID")

                requestBody.Add("member_ids", generateMemberListPagination(data("MarketingListKey"), 0, 40000))
                If requestBody("member_ids").Count > 0 Then
                    If underTheshold() Then
                        responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups/" & data("ExternalMarketingKey") & "/members", serializer.SerializeASObject(requestBody, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                        emmaRequestCounter += 1
                    End If
                End If

                removeMembersFromGroup(data)

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Removes the ids from generateDeleteList from the group in one PUT to members/remove.
        ''' sendList is declared outside the Try so that the Catch can resend its ids.
        ''' </summary>
        Public Overrides Sub removeMembersFromGroup(ByVal data As Object)
            Dim requestBody As New com.TheSilentGroup.Fluorine.ASObject
            Dim systemID As String = ""
            Dim responseString As String
            Dim sendList As Object = Nothing
            Dim serializer As New WJsonSerializer

            Try
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                systemID = mailingSetup("SystemID")
                sendList = generateDeleteList(data("MarketingListKey"))
                If sendList.Count > 0 Then
                    requestBody.Add("member_ids", sendList)
                    If underTheshold() Then
                        responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups/" & data("ExternalMarketingKey") & "/members/remove", serializer.SerializeASObject(requestBody, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                        emmaRequestCounter += 1
                    End If
                End If
            Catch ex As Exception
                ' When the batch fails with a 500 whose text says an id is not in the group, each
                ' id is resent alone so the other removals still happen; three ids with one stale
                ' one give three requests, and only the stale one's error is swallowed. A
                ' not-in-list message without 500 is ignored with no resend, and any other error
                ' is raised.
                If ex.Message.Contains("list.remove(x): x not in list") And ex.Message.Contains("500") Then  'Encounter 500 error that list.remove(x)...not in list
                    For i As Integer = 0 To sendList.Count - 1
                        Dim arrayList As New ArrayList
                        arrayList.Add(sendList(i))
                        requestBody.Clear()
                        requestBody.Add("member_ids", arrayList.ToArray)
                        Try
                            If underTheshold() Then
                                responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/groups/" & data("ExternalMarketingKey") & "/members/remove", serializer.SerializeASObject(requestBody, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                                emmaRequestCounter += 1
                            End If
                        Catch ex1 As Exception
                            ' Only the not-in-list error is tolerated for a single id; any other
                            ' error ends the loop and is raised.
                            If Not ex1.Message.Contains("list.remove(x): x not in list") Then
                                Throw New Exception(ex1.Message)
                            End If
                        End Try
                    Next
                ElseIf Not ex.Message.Contains("list.remove(x): x not in list") Then
                    Throw New Exception(ex.Message)
                End If
            End Try




        End Sub

#End Region

#Region "Members"

        ''' <summary>
        ''' Sends one member, with fields from getMemberInfo plus DEFAULT_Email, to members/add and
        ''' saves the returned member_id. IGNORE_ALWAYS_MemberID names the row: a leading "U" means
        ''' tUser and an "L" means tUserLead, so "U42" updates the tUser row with UserKey 42 for
        ''' this company.
        ''' </summary>
        Public Overrides Sub addMember(ByVal data As Object)
            Dim systemID As String

            Dim response As String
            Dim bodyObj As New com.TheSilentGroup.Fluorine.ASObject
            Dim responseObj As New com.TheSilentGroup.Fluorine.ASObject
            Dim serializer As New WJsonSerializer

            Try
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                systemID = mailingSetup("SystemID")
                bodyObj.Add("fields", getMemberInfo(data, Nothing))
                bodyObj.Add("email", data("DEFAULT_Email"))
                If underTheshold() Then
                    response = HTTPService.Send(HOST_URL & "/" & systemID & "/members/add", serializer.SerializeASObject(bodyObj, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_POST, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), True, True, True, True)
                    emmaRequestCounter += 1
                End If
                If response Is Nothing Then Exit Sub
                responseObj = serializer.DeserializeObject(response)

                ' Either added being true, or status "a" with a positive member_id, counts as a
                ' new member, and its id is always stored.
                If responseObj("added") Or (responseObj("status") = "a" And responseObj("member_id") > 0) Then

                    If data("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "U" Then
                        ' Replace removes each "U", leaving the numeric key: "U42" gives 42.
                        Dim userKey As Long = data("IGNORE_ALWAYS_MemberID").ToString.Replace("U", "")
                        l.RemoveParameters()
                        l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET ExternalMarketingKey = " & CLng(responseObj("member_id")) & " WHERE UserKey = " & userKey & " AND OwnerCompanyKey = " & companyKey)
                    ElseIf data("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "L" Then
                        Dim userLeadKey As Long = data("IGNORE_ALWAYS_MemberID").ToString.Replace("L", "")
                        l.RemoveParameters()
                        l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET ExternalMarketingKey = " & CLng(responseObj("member_id")) & " WHERE UserLeadKey = " & userLeadKey & " AND CompanyKey = " & companyKey)
                    End If

                ElseIf (responseObj("status") = "e" Or responseObj("status") = "o") And responseObj("member_id") > 0 Then

                    If responseObj("member_id") <> m.OverrideNull(data("IGNORE_ExternalMarketingKey"), 0) Then
                        If data("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "U" Then
                            Dim userKey As Long = data("IGNORE_ALWAYS_MemberID").ToString.Replace("U", "")
                            l.RemoveParameters()
                            l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET ExternalMarketingKey = " & CLng(responseObj("member_id")) & " WHERE UserKey = " & userKey & " AND OwnerCompanyKey = " & companyKey)
                        ElseIf data("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "L" Then
                            Dim userLeadKey As Long = data("IGNORE_ALWAYS_MemberID").ToString.Replace("L", "")
                            l.RemoveParameters()
                            l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET ExternalMarketingKey = " & CLng(responseObj("member_id")) & " WHERE UserLeadKey = " & userLeadKey & " AND CompanyKey = " & companyKey)
                        End If
                    End If

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Sub


        ''' <summary>
        ''' data is an array of member rows. The account's field list is downloaded into fieldsJSON,
        ''' and its lowercased display names are mapped to shortcut names in fieldMap. Each row is
        ''' then sent as an update when it has a key, or added otherwise. All rows are skipped when
        ''' underTheshold is false on entry, and any row error not handled below stops the remaining
        ''' rows.
        ''' </summary>
        Public Overrides Sub updateMember(ByVal data As Object)
            Dim systemID As String

            Dim responseString As String
            Dim bodyObj As New com.TheSilentGroup.Fluorine.ASObject
            Dim responseObj As New com.TheSilentGroup.Fluorine.ASObject
            Dim serializer As New WJsonSerializer

            Try
                If data.length > 0 Then
                    If mailingSetup Is Nothing Then
                        mailingSetup = getMailingSetup()
                    End If
                    systemID = mailingSetup("SystemID")

                    If underTheshold() Then

                        ' fieldsJSON keeps its value between calls, so the fields are fetched only
                        ' while it is blank.
                        If m.OverrideBlank(fieldsJSON, "").Length = 0 Then
                            fieldsJSON = HTTPService.Send(HOST_URL & "/" & systemID & "/fields", , HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                            emmaRequestCounter += 1
                        End If


                        Dim fieldsResponseObj As com.TheSilentGroup.Fluorine.ASObject = serializer.DeserializeObject(fieldsJSON)
                        For i As Integer = 0 To fieldsResponseObj("array").length - 1
                            ' Names already in fieldMap are skipped, so repeat calls, and two
                            ' fields with the same lowercased display name, keep the first
                            ' shortcut.
                            If Not fieldMap.ContainsKey(fieldsResponseObj("array")(i)("display_name").ToLower) Then
                                fieldMap.Add(fieldsResponseObj("array")(i)("display_name").ToLower, fieldsResponseObj("array")(i)("shortcut_name"))
                            End If
                        Next


                        For i As Integer = 0 To data.length - 1
                            ' A positive IGNORE_ExternalMarketingKey means the member already
                            ' exists on the service, so its record is updated by id; otherwise
                            ' addMember creates it.
                            If m.OverrideBlank(data(i)("IGNORE_ExternalMarketingKey"), 0) > 0 Then
                                ' the user has been exported
                                bodyObj.Clear()
                                bodyObj.Add("fields", getMemberInfo(data(i), Nothing))
                                ' RTrim strips trailing spaces from the address before it is sent.
                                bodyObj.Add("email", RTrim(data(i)("DEFAULT_Email")))

                                Dim memberIDParsed As String = ""

                                '*******SENDING********
                                If underTheshold() Then
                                    Try
                                        ' The first try passes encodedContentLength True; a
                                        ' rate-limit retry inside sendToEmma passes False.
                                        responseString = sendToEmma(HOST_URL & "/" & systemID & "/members/" & data(i)("IGNORE_ExternalMarketingKey").ToString, serializer.SerializeASObject(bodyObj, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", mailingSetup("UserID"), mailingSetup("Password"), , True)
                                        ' After a successful update the row's message is set to an
                                        ' empty string.
                                        updateDBMemberMessage(data(i)("IGNORE_ALWAYS_MemberID"), "")


                                    Catch ex As Exception
                                        ' The stored id is unknown to the service, so the member
                                        ' is added afresh; a failure of that add is recorded on
                                        ' the row instead of stopping the loop.
                                        If ex.Message.Contains("Entity not found") Then ' will add member if member cannot be found
                                            Try
                                                addMember(data(i))
                                            Catch ex1 As Exception
                                                updateDBMemberMessage(data(i)("IGNORE_ALWAYS_MemberID"), ex1.Message)
                                            End Try
                                        ElseIf ex.Message.Contains("Email is invalid") Then
                                            ' An invalid address is recorded on the row, and the
                                            ' loop goes on to the next row.
                                            updateDBMemberMessage(data(i)("IGNORE_ALWAYS_MemberID"), ex.Message)
                                        ElseIf ex.Message.Contains("Email already exists") Then
                                            ' The reply text carries the existing id: {"error":
                                            ' "Email already exists. Member ID 123"} gives "123",
                                            ' whatever Send appended after the reply.
                                            Dim newMemberID As String = Split(ex.Message, "Member ID ")(1).Split("""")(0)
                                            ' update member id

                                            If data(i)("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "U" Then
                                                ' The parsed id replaces the row's key, so later
                                                ' updates address the member that already holds this
                                                ' address.
                                                Dim userKey As Long = data(i)("IGNORE_ALWAYS_MemberID").ToString.Replace("U", "")
                                                l.RemoveParameters()
                                                l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET ExternalMarketingKey = " & CLng(newMemberID) & " WHERE UserKey = " & userKey & " AND OwnerCompanyKey = " & companyKey)
                                            ElseIf data(i)("IGNORE_ALWAYS_MemberID").ToString.Substring(0, 1) = "L" Then
                                                Dim userLeadKey As Long = data(i)("IGNORE_ALWAYS_MemberID").ToString.Replace("L", "")
                                                l.RemoveParameters()
                                                l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET ExternalMarketingKey = " & CLng(newMemberID) & " WHERE UserLeadKey = " & userLeadKey & " AND CompanyKey = " & companyKey)
                                            End If

                                        Else
                                            ' Any other error ends updateMember, and the rows
                                            ' after this one are not processed.
                                            Throw New Exception(ex.Message)
                                        End If
                                    End Try

                                End If
                            Else
                                addMember(data(i))
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Sends one request and returns the reply passed through m.OverrideBlank. On "Rate Limit
        ''' Exceeded" it sleeps 60 seconds, resets startTime and emmaRequestCounter, and calls
        ''' itself with attempts + 1. Because a retry happens only while attempts &lt; 2, a request
        ''' is tried at most three times, with up to two minutes of sleep, before the error is
        ''' raised.
        ''' </summary>
        Private Function sendToEmma(ByVal url As String, ByVal data As Object, ByVal method As HTTPService.HTTPMethod, ByVal type As String, ByVal uid As String, ByVal pwd As String, Optional ByVal attempts As Integer = 0, Optional ByVal encodedContentLength As Boolean = False) As String
            Try
                LogMessage("Send To Emma", False)
                ' The counter rises before Send, so failed and rate-limited requests are counted
                ' too.
                emmaRequestCounter += 1
                Dim response As String = HTTPService.Send(url, data, method, type, , False, uid, pwd, encodedContentLength, True, True, True)
                Return m.OverrideBlank(response)

            Catch ex As Exception
                LogMessage("attempts: " & attempts & " ---MSG--- " & ex.Message & " ---STACK--- " & ex.StackTrace, False)
                If attempts < 2 And ex.Message.Contains("Rate Limit Exceeded") Then
                    '60 seconds // account because Emma has a time-based clock, then add 5 seconds just to be careful
                    LogMessage("//********************************** SLEEPING (sendToEmma): " & System.DateTime.Now.ToString & vbCrLf, False)
                    System.Threading.Thread.Sleep(60000)
                    LogMessage("\\********************************** WAKING UP (sendToEmma): " & System.DateTime.Now.ToString & vbCrLf, False)
                    ' startTime and the counter start over after the pause, the same values
                    ' processCampaigns logs before its requests.
                    startTime = Now
                    emmaRequestCounter = 0
                    Dim att As Integer = attempts + 1
                    Try
                        ' Retries pass encodedContentLength False, whatever the first call used.
                        Return sendToEmma(url, data, method, type, uid, pwd, att, False)
                    Catch ex2 As Exception
                        LogMessage("attempts: " & attempts & " ---MSG--- " & ex2.Message & " ---STACK--- " & ex2.StackTrace, False)
                        Throw New Exception(ex2.Message)
                    End Try
                Else
                    LogMessage("attempts: " & attempts & " ---MSG--- " & ex.Message & " ---STACK--- " & ex.StackTrace, False)
                    Throw New Exception(ex.Message)
                End If

            End Try
        End Function

        ''' <summary>
        ''' Collects the positive ExternalMarketingKey values of the rows as strings and deletes
        ''' them with one PUT to members/delete. Rows without a key are skipped, and no request is
        ''' made when data is empty or no keys remain.
        ''' </summary>
        Public Overrides Sub deleteMember(ByVal data As Object)
            Dim requestBody As New com.TheSilentGroup.Fluorine.ASObject
            Dim responseString As String
            Dim serializer As New WJsonSerializer
            Dim list As New ArrayList
            Try
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                If data.length > 0 Then
                    Dim item As New com.TheSilentGroup.Fluorine.ASObject
                    For i As Integer = 0 To data.length - 1
                        If m.OverrideBlank(data(i)("ExternalMarketingKey"), 0) > 0 Then
                            list.Add(data(i)("ExternalMarketingKey").ToString)
                        End If
                    Next
                    If list.Count > 0 Then
                        requestBody.Add("member_ids", list)
                        Dim systemID As String = mailingSetup("SystemID")
                        If underTheshold() Then
                            responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/members/delete", serializer.SerializeASObject(requestBody, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_PUT, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                            emmaRequestCounter += 1
                        End If

                    End If


                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

#End Region

#Region "Fields"
        ''' <summary>
        ''' Creates a service field for each column of vMailingMembers_EMMA except those starting
        ''' with IGNORE_ or DEFAULT_, named after the column in lowercase with underscores as
        ''' spaces, so "Home_Phone" becomes "home phone".
        ''' </summary>
        Public Overrides Sub addFields()
            Dim jobject As Object
            Dim serializer As New WJsonSerializer
            Try
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If
                Dim systemID As String = mailingSetup("SystemID")

                Dim ds As DataSet
                l.RemoveParameters()
                ' The 1 = 2 filter returns no rows, only the column list.
                ds = l.ExecuteDataset(CommandType.Text, "SELECT * FROM vMailingMembers_EMMA WHERE 1 = 2")

                Dim responseString As String
                If ds.Tables(0).Columns.Count > 0 Then
                    For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        Dim cName As String = ds.Tables(0).Columns(i).ColumnName
                        If Not cName.StartsWith("IGNORE_") And Not cName.StartsWith("DEFAULT_") Then
                            ' columnOrder is set from the account's current field count before the
                            ' first create, so five existing fields give 5. While it stays 0 the
                            ' list is fetched again for each column, and this GET is not gated by
                            ' underTheshold.
                            If columnOrder = 0 Then
                                responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/fields", , HTTPService.HTTPMethod.HTTP_GET, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                                emmaRequestCounter += 1
                                columnOrder = serializer.DeserializeObject(responseString)("array").Length
                            End If

                            jobject = getFieldInfo(cName.Replace("_", " ").ToLower, cName.Replace("_", " ").ToLower)
                            If underTheshold() Then
                                Try
                                    responseString = HTTPService.Send(HOST_URL & "/" & systemID & "/fields", serializer.SerializeASObject(jobject, "yyyy'-'MM'-'dd'T'HH':'mm':'ss"), HTTPService.HTTPMethod.HTTP_POST, "application/x-www-form-urlencoded", , False, mailingSetup("UserID"), mailingSetup("Password"), False, True, True, True)
                                    emmaRequestCounter += 1
                                Catch ex As Exception
                                    'no worries because it already exists
                                    If ex.Message.Contains("name already exists") Then
                                        ' A field whose name exists was not added, so columnOrder
                                        ' goes down by one; if that brings it to 0, the next
                                        ' column fetches the field list again.
                                        columnOrder -= 1
                                    Else
                                        ' Other errors keep the original as inner exception, but
                                        ' the outer Catch then rethrows with the message alone.
                                        Throw New Exception(ex.Message, ex)
                                    End If
                                End Try
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

#End Region


    End Class


End Namespace

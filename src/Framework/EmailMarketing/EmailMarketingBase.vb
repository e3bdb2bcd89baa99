' Shared base for email-marketing vendor integrations. Subclasses implement the MustOverride
' web-service calls, and this class supplies the rest: database reads that feed those calls,
' builders for key/value and ASObject payloads, a request-rate throttle, and handlers that turn
' vendor response lists into local database changes. companyKey, userKey and the data-access
' object l are used here without being declared, and every database method clears l's parameters
' first because the one object is reused for each call. processResponse sends each response list
' to a handler by type; the handler looks up the local record by member id and email, then links
' an activity or changes the record according to the action.
Imports com.TheSilentGroup.Fluorine
Imports WelneLio.Support
Imports WelneLio.myEmma

Namespace Framework.EmailMarketing
Public MustInherit Class EmailMarketingBase
    Inherits RemoteObjectHandler
    Implements IEmailMarketingBase

    ''' <summary>
    ''' Numbering starts at 1, so a marketingVendor left at its default value of 0 matches none of
    ''' these members.
    ''' </summary>
    Public Enum marketingVendor
        myEmma = 1
        emmaJSON = 2
        mailChimp = 3
        constantContact = 4
    End Enum

    ''' <summary>
    ''' processResponse compares its type argument against these four strings; a type equal to none
    ''' of them falls through the Select Case and nothing happens.
    ''' </summary>
    Public Const RESPONSE_TYPE_BB As String = "bounceback"
    Public Const RESPONSE_TYPE_OO As String = "optout"
    Public Const RESPONSE_TYPE_CLICK As String = "click"
    Public Const RESPONSE_TYPE_OPEN As String = "opens"

    ''' <summary>
    ''' Nothing in this class assigns mailingSetup; isInitialized and lastSync index it by column
    ''' name, so it must be assigned before either property is read.
    ''' </summary>
    Protected mailingSetup As Object
    ''' <summary>
    ''' Set only by getMailingSetup when a row is found; getMailingInfo returns it and gives Nothing
    ''' until then.
    ''' </summary>
    Protected mailingSetupDT As DataTable

    ''' <summary>
    ''' userList is filled by initUserList and deleteList by initDeleteList; the getUserList and
    ''' getDeleteList properties return their first table, so each init must run before its property
    ''' is read.
    ''' </summary>
    Protected userList As DataSet
    Protected deleteList As DataSet

    Protected application As String

    Protected activityKey As Long
    ''' <summary>
    ''' Keys are lowercase display-style names such as "postal code"; values are vendor field names,
    ''' which getMemberInfo lowercases before use.
    ''' </summary>
    Protected fieldMap As New Hashtable
    'when a new field is added it needs a column order number.  This will keep track of it
    Protected columnOrder As Long = 0
    Public Const EMAIL_CALLER_UI As String = "UI"
    Public Const EMAIL_CALLER_TM As String = "EmailMarketing - TM"
    Protected fieldsJSON As String


#Region "Web Service Calls"
    Public MustOverride Function getCampaigns(data As Object) As ASObject Implements IEmailMarketingBase.getCampaigns
    Public MustOverride Sub processCampaigns(data As Object) Implements IEmailMarketingBase.processCampaigns
    Public MustOverride Sub createGroup(data As Object) Implements IEmailMarketingBase.createGroup
    Public MustOverride Sub updateGroups(data As Object) Implements IEmailMarketingBase.updateGroups
    Public MustOverride Sub addMembersToGroup(data As Object) Implements IEmailMarketingBase.addMembersToGroup
    Public MustOverride Sub removeMembersFromGroup(data As Object) Implements IEmailMarketingBase.removeMembersFromGroup
    Public MustOverride Sub addMember(data As Object) Implements IEmailMarketingBase.addMember
    Public MustOverride Sub updateMember(data As Object) Implements IEmailMarketingBase.updateMember
    Public MustOverride Sub deleteMember(data As Object) Implements IEmailMarketingBase.deleteMember
    Public MustOverride Sub addFields() Implements IEmailMarketingBase.addFields
#End Region

    ''' <summary>
    ''' Sets the flag that isInitialized reads, but the mailingSetup object held in memory is not
    ''' refreshed, so isInitialized keeps its old value until that row is reloaded.
    ''' </summary>
    Public Sub updateInitialized(data As Object) Implements IEmailMarketingBase.updateInitialized
        l.RemoveParameters()
        ' The company comes from this instance's companyKey.
        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        l.ExecNonQuery(CommandType.Text, "UPDATE tMailingSetup SET Initialized = 1 WHERE CompanyKey = @CompanyKey")
    End Sub

    ''' <summary>
    ''' Returns the first setup row and caches the whole table in mailingSetupDT; when l.Populated
    ''' is false it returns Nothing and leaves the cached table as it was.
    ''' </summary>
    Protected Function getMailingSetup() As DataRow Implements IEmailMarketingBase.getMailingSetup
        Dim mailingSetupDS As DataSet

        l.RemoveParameters()
        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        mailingSetupDS = l.ExecuteDataset("sptMailingSetupGet")
        If l.Populated Then
            Me.mailingSetupDT = mailingSetupDS.Tables(0)
            Return mailingSetupDS.Tables(0).Rows(0)
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Asks the stored procedure for one page of a list (rowStart to rowEnd) and keeps only
    ''' ExternalMarketingKey values above zero; blank or null keys become 0 through OverrideBlank
    ''' and are dropped, so keys 15, null, 0, 22 give [15, 22].
    ''' </summary>
    Protected Function generateMemberListPagination(marketingListKey As Integer, rowStart As Integer, rowEnd As Integer)
        Dim memberIdArray As New ArrayList
        Dim dt As DataTable
        l.RemoveParameters()

        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        l.AddParameter("@MarketingListKey", marketingListKey, 0, 0)
        l.AddParameter("@RowStart", rowStart, 0, 0)
        l.AddParameter("@RowEnd", rowEnd, 0, 0)
        dt = l.ExecuteDataTable("sptMarketingListListGetGroupsPagination")

        For i = 0 To dt.Rows.Count - 1
            If OverrideBlank(dt.Rows(i)("ExternalMarketingKey"), 0, "") > 0 Then
                memberIdArray.Add(dt.Rows(i)("ExternalMarketingKey"))
            End If
        Next

        Return memberIdArray
    End Function

    ''' <summary>
    ''' Applies the same positive-key filter as generateMemberListPagination, but to the rows
    ''' returned by the list's delete procedure.
    ''' </summary>
    Protected Function generateDeleteList(marketingListKey As Integer)
        Dim dt As DataTable
        Dim i As Integer
        Dim count As Integer = 0

        l.RemoveParameters()
        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        l.AddParameter("@MarketingListKey", marketingListKey, 0, 0)
        dt = l.ExecuteDataTable("sptMarketingListListGetDeletes")
        Dim memberIdArray As New ArrayList
        For i = 0 To dt.Rows.Count - 1
            If OverrideBlank(dt.Rows(i)("ExternalMarketingKey"), 0, "") > 0 Then
                memberIdArray.Add(dt.Rows(i)("ExternalMarketingKey"))
            End If
        Next

        Return memberIdArray
    End Function

#Region "Build Data Structures for sending to web services"

    ''' <summary>
    ''' Wraps the id as a single pair; buildKeyValue turns it into the KeyValue array the
    ''' web-service call takes.
    ''' </summary>
    Protected Function buildCampaigns(mailingId As String)
        Dim values(,) As String = {{"mailing_id", mailingId}}
        Return buildKeyValue(values)
    End Function

    Protected Function getLoginInfo(login As Object)
        ' login must be indexable by "UserID", "Password" and "SystemID"; their values are renamed
        ' to the three field names the remote service expects.
        Dim values(,) As String = {{"login", login("UserID")}, {"password", login("Password")}, {"emma_account_id", login("SystemID")}}
        Return buildKeyValue(values)
    End Function

    ''' <summary>
    ''' Keys is a collection of columns read through ColumnName. IGNORE_ columns are skipped,
    ''' DEFAULT_ is stripped and the rest is lowercased, so DEFAULT_First_Name becomes first_name,
    ''' and null values become "". Entries are packed from the front, so the array has a free slot
    ''' for each skipped column plus one extra slot, and all of them stay Nothing at the end.
    ''' </summary>
    Protected Function getMemberInfoDR(data As Object, Keys As Object)
        Dim objKeyValue(Keys.Count) As KeyValue
        Dim eCount As Integer = 0

        For Each entry As Object In Keys
            If Not entry.ColumnName.StartsWith("IGNORE_") Then
                Dim objTempKeyValue As New KeyValue

                objTempKeyValue.key = entry.ColumnName.Replace("DEFAULT_", "").ToLower
                objTempKeyValue.value = OverrideNull(data(entry.ColumnName), "")
                objKeyValue.SetValue(objTempKeyValue, eCount)
                eCount += 1
            End If
        Next

        Return objKeyValue
    End Function

    Protected Sub initUserList(Optional lastModified As String = "01/01/1901") Implements IEmailMarketingBase.initUserList
        l.RemoveParameters()
        ' Selects this company's members modified after lastModified that have a non-empty email.
        ' The string goes through TimeZone.ToLocalTime, so it is implicitly converted to a Date
        ' first; the 1901 default makes the date filter let through every dated row.
        userList = l.ExecuteDataset(CommandType.Text, "SELECT * FROM vMailingMembers_EMMA WHERE IGNORE_ALWAYS_CompanyKey = " & companyKey & " AND Last_Modified > '" & TimeZone.CurrentTimeZone.ToLocalTime(lastModified) & "' AND ISNULL(DEFAULT_Email,'') <> '' ")
    End Sub

    Protected Sub initDeleteList(Optional lastModified As String = "01/01/1901") Implements IEmailMarketingBase.initDeleteList
        l.RemoveParameters()
        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        ' CDate parses lastModified by the current culture and DBDateValue wraps it for the
        ' procedure; with the 1901 default every logged delete after that date is returned.
        l.AddParameter("@LastSync", DBDateValue(CDate(lastModified)), 0, 0)
        deleteList = l.ExecuteDataset("sptMarketingListListDeleteLogGet")
    End Sub

    ''' <summary>
    ''' Builds an ASObject keyed by vendor field name. For example, DEFAULT_Zip_Code becomes "Zip
    ''' Code", then "postal code", and is added under fieldMap("postal code") lowercased. Keys
    ''' starting with IGNORE_, the email, Last_Modified and mx_internal_uid are skipped, as is
    ''' "Middle Name", and so is any key without a fieldMap entry. data must enumerate as
    ''' DictionaryEntry.
    ''' </summary>
    Protected Function getMemberInfo(data As Object, Optional Keys As Object = Nothing) As Object
        Dim aso As New ASObject

        If data.Count > 0 Then
            If Not aso Is Nothing Then
                For Each de As DictionaryEntry In data
                    If Not de.Key.ToString.StartsWith("IGNORE_") Then
                        If de.Key <> "DEFAULT_Email" And de.Key <> "Last_Modified" And de.Key <> "mx_internal_uid" Then 'EMMA WATCHOUT
                            Dim key As String = de.Key.ToString.Replace("DEFAULT_", "").Replace("_", " ")
                            key = key.Replace("Company", "company name").Replace("Zip Code", "postal code").Replace("Province", "state/province")
                            If Not key = "Middle Name" Then
                                If fieldMap.Contains(key.ToLower) Then
                                    aso.Add(fieldMap(key.ToLower).ToString.ToLower, de.Value)
                                End If
                            End If
                        End If
                    End If

                Next
            End If
        End If

        Return aso
    End Function

    Protected Function getFieldInfo(shortFieldTitle As String, formDisplayText As String) As Object
        Dim aso As New ASObject

        ' columnOrder is incremented before use, so the first field built by an instance gets 1
        ' and the next gets 2; it is never reset here.
        columnOrder += 1

        ' Spaces become underscores in the shortcut, so "Zip Code" is sent as "Zip_Code", while
        ' the display name keeps the text as given.
        aso.Add("shortcut_name", shortFieldTitle.Replace(" ", "_"))
        aso.Add("display_name", formDisplayText)
        aso.Add("field_type", "text")
        aso.Add("column_order", columnOrder)

        Return aso
    End Function

    ''' <summary>
    ''' values is a two-column array of key/value rows. In VB, Dim objKeyValue(n) creates n+1 slots,
    ''' so {{"mailing_id","42"}} returns one KeyValue followed by a slot left Nothing.
    ''' </summary>
    Protected Function buildKeyValue(values As Array)
        Dim objKeyValue(values.GetLength(0)) As KeyValue
        Dim objTempKeyValue As KeyValue

        For i As Integer = 0 To values.GetLength(0) - 1
            objTempKeyValue = New KeyValue
            objTempKeyValue.key = values(i, 0)
            objTempKeyValue.value = values(i, 1)
            objKeyValue.SetValue(objTempKeyValue, i)
        Next

        Return objKeyValue
    End Function
#End Region

    ''' <summary>
    ''' Start of the current throttle window; it stays DateTime.MinValue until set through
    ''' startTime, so a check made before that goes straight to the sleep branch.
    ''' </summary>
    Private _startTime As DateTime
    ''' <summary>
    ''' Not incremented in this class; callers count their requests through the emmaRequestCounter
    ''' property, and underTheshold resets it.
    ''' </summary>
    Private _emmaRequestCounter As Integer = 0

    ''' <summary>
    ''' Acts as a blocking gate and returns True on both paths. When the limit is passed or the
    ''' window is over, it sleeps 60 seconds, then starts a new window with the counter at 0 before
    ''' returning.
    ''' </summary>
    Public Function underTheshold() As Boolean
        Dim currentTime As DateTime = DateTime.Now
        Me.LogMessage("CHECK threshold: " & _startTime.ToString & " :: " & currentTime.ToString & " :: " & _emmaRequestCounter)

        ' DateDiff by minutes counts minute boundaries crossed, not 60-second spans, so 10:00:59
        ' to 10:01:00 already counts as 1 and closes the window. Up to 125 counted requests still
        ' pass.
        If DateDiff(DateInterval.Minute, _startTime, currentTime) < 1 And _emmaRequestCounter <= 125 Then
            Me.LogMessage("----------------------")
            Me.LogMessage("underthreshold: " & _startTime.ToString & " :: " & currentTime.ToString & " :: " & _emmaRequestCounter)
            Me.LogMessage("----------------------" & vbNewLine)
            Return True
        Else
            Me.LogMessage("//********************************** SLEEPING: " & DateTime.Now.ToString & vbNewLine)
            Threading.Thread.Sleep(60000)
            Me.LogMessage("\\********************************** WAKING UP: " & DateTime.Now.ToString & vbNewLine)
            _startTime = DateTime.Now
            _emmaRequestCounter = 0
            Return True
        End If
    End Function

#Region "Properties"
    Public ReadOnly Property getUserList As DataTable Implements IEmailMarketingBase.getUserList
        Get
            Return userList.Tables(0)
        End Get
    End Property

    Public ReadOnly Property getDeleteList As DataTable Implements IEmailMarketingBase.getDeleteList
        Get
            Return deleteList.Tables(0)
        End Get
    End Property

    Public ReadOnly Property getMailingInfo() As DataTable Implements IEmailMarketingBase.getMailingInfo
        Get
            Return mailingSetupDT
        End Get
    End Property

    Public ReadOnly Property isInitialized() As Boolean Implements IEmailMarketingBase.isInitialized
        Get
            ' DBBool converts the setup row's Initialized column; mailingSetup must already hold
            ' that row.
            Return DBBool(mailingSetup("Initialized"))
        End Get
    End Property

    Public ReadOnly Property lastSync() As DateTime Implements IEmailMarketingBase.lastSync
        Get
            ' A null LastSync falls back to the string "01/01/1901", which is implicitly converted
            ' to the DateTime return type.
            Return OverrideNull(mailingSetup("LastSync"), "01/01/1901")
        End Get
    End Property

    Public Property startTime() As DateTime Implements IEmailMarketingBase.startTime
        Get
            Return _startTime
        End Get
        Set(ByVal value As DateTime)
            _startTime = value
        End Set
    End Property

    ''' <summary>
    ''' Public so the calling code can count each remote request; underTheshold compares it against
    ''' 125 and sets it back to 0.
    ''' </summary>
    Public Property emmaRequestCounter() As Integer
        Get
            Return _emmaRequestCounter
        End Get
        Set(ByVal value As Integer)
            _emmaRequestCounter = value
        End Set
    End Property


#End Region

#Region "DB Functions"

    ''' <summary>
    ''' Removes the entity's list membership through the stored procedure; a key of zero or less
    ''' does nothing. Return values -1 and -2 throw, other negative values pass silently, and
    ''' nothing is checked when l reports errors.
    ''' </summary>
    Private Sub removeDBMember(entity As String, entityKey As Long, activityKey As Long)

        If entityKey > 0 Then
            l.RemoveParameters()
            l.AddParameter("@Entity", entity, 0, 0)
            l.AddParameter("@EntityKey", entityKey, 0, 0)
            l.AddParameter("@UserKey", userKey, 0, 0)
            l.AddParameter("@Application", application, 0, 0)
            l.ExecNonQuery("sptMarketingListListDelete")
            If l.ErrorCount = 0 Then
                If l.ReturnValue < 0 Then
                    If l.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated.")
                    ElseIf l.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted.")
                    End If
                    'bounce back contains invalid message in the log
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the name and owner before deleting, because they are needed for the event log entry
    ''' written after the record is gone. Only tUserLead and tUser are handled.
    ''' </summary>
    Private Sub deleteDBMember(entity As String, entityKey As Long, activityKey As Long)
        Dim fu As Support.Functions = New Support.Functions(l)
        Dim session As New DBSession
        ' Not loaded from the database: DBSession.Load opens a DAL of its own, without this class's connection.
        Dim userName As String = ""
        Dim ownerName As String = ""

        If entityKey > 0 Then
            Select Case entity
                Case "tUserLead"
                    l.RemoveParameters()
                    l.AddParameter("@UserLeadKey", entityKey, 0, 0)
                    Dim dr As DataRow = l.ExecuteDataRow("sptUserLeadGet")
                    ' OverrideBlank turns null name parts into blanks, so a lead with no first
                    ' name is logged as " Smith"-style text with a leading space.
                    userName = OverrideBlank(dr("FirstName")) & " " & OverrideBlank(dr("LastName"))
                    ' A blank OwnerKey becomes 0 before it is passed to GetUserName.
                    ownerName = fu.GetUserName(OverrideBlank(dr("OwnerKey"), 0, ""))
                    l.RemoveParameters()
                    l.AddParameter("@UserLeadKey", entityKey, 0, 0)
                    l.AddParameter("@UserKey", userKey, 0, 0)
                    l.ExecNonQuery("sptUserLeadDelete")
                Case "tUser"
                    Dim dr As DataRow = fu.GetUserRow(entityKey)
                    userName = fu.GetUserName(entityKey)
                    ' The owner name is looked up only for a positive OwnerKey; otherwise it stays
                    ' "".
                    If OverrideNull(dr("OwnerKey"), 0) > 0 Then
                        ownerName = fu.GetUserName(dr("OwnerKey"))
                    End If
                    l.RemoveParameters()
                    l.AddParameter("@UserKey", entityKey, 0, 0)
                    l.AddParameter("@ModifiedByKey", userKey, 0, 0)
                    l.AddParameter("@Application", application, 0, 0)
                    l.ExecNonQuery("sptUserDeleteContact")
            End Select
            If l.ErrorCount = 0 Then

                ' A negative return value skips the event log; any other value logs a Contact or
                ' Lead deletion, with the owner name as an argument.
                If l.ReturnValue < 0 Then
                    'bounce back contains invalid message in the log
                Else
                    If entity = "tUser" Then
                        fu.LogEvent(session, "Contact", entityKey, "Deleted", 0, "Contact " & userName & " was deleted by TM - nightly Emma", ownerName, "")
                    Else
                        fu.LogEvent(session, "Lead", entityKey, "Deleted", 0, "Lead " & userName & " was deleted by TM - nightly Emma", ownerName, "")
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' key is a one-letter prefix followed by the record key: "L123" updates tUserLead 123 and
    ''' "U45" updates tUser 45. Any other prefix, or an empty key, changes nothing.
    ''' </summary>
    Protected Sub updateDBMemberMessage(key As String, message As String)
        If key.Length > 0 Then
            Dim entity As String = key.Substring(0, 1)
            Dim entityKey As String = key.Substring(1, key.Length - 1)
            Select Case entity
                Case "L"
                    l.RemoveParameters()
                    l.AddParameter("@MarketingMessage", message, 0, 0)
                    l.AddParameter("@EntityKey", entityKey, 0, 0)
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET MarketingMessage = @MarketingMessage WHERE UserLeadKey = @EntityKey")
                Case "U"
                    l.RemoveParameters()
                    l.AddParameter("@MarketingMessage", message, 0, 0)
                    l.AddParameter("@EntityKey", entityKey, 0, 0)
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET MarketingMessage = @MarketingMessage WHERE UserKey = @EntityKey")
            End Select
        End If


    End Sub

    ''' <summary>
    ''' Deactivates the record only within this company, using CompanyKey for leads and
    ''' OwnerCompanyKey for users. Return codes -1 and -2 throw with the method name in the message.
    ''' </summary>
    Private Sub updateDBMember(entity As String, entityKey As Long, activityKey As Long)
        If entityKey > 0 Then

            Select Case entity
                Case "tUserLead"
                    l.RemoveParameters()
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET Active = 0 WHERE CompanyKey = " & companyKey.ToString & " AND UserLeadKey = " & entityKey)
                Case "tUser"
                    l.RemoveParameters()
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET Active = 0 WHERE OwnerCompanyKey = " & companyKey.ToString & " AND UserKey = " & entityKey)
            End Select

            If l.ErrorCount = 0 Then
                If l.ReturnValue < 0 Then
                    If l.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated. (method: updateDBMember code: - 1)")
                    ElseIf l.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted. (method: updateDBMember code: - 2)")
                    End If
                    'bounce back contains invalid message in the log
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets DoNotEmail with the same company scoping and the same return-code checks as
    ''' updateDBMember.
    ''' </summary>
    Private Sub updateDBMemberEmailPreference(entity As String, entityKey As Long)
        If entityKey > 0 Then

            Select Case entity
                Case "tUserLead"
                    l.RemoveParameters()
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET DoNotEmail = 1 WHERE CompanyKey = " & companyKey.ToString & " AND UserLeadKey = " & entityKey)
                Case "tUser"
                    l.RemoveParameters()
                    l.ExecNonQuery(CommandType.Text, "UPDATE tUser SET DoNotEmail = 1 WHERE OwnerCompanyKey = " & companyKey.ToString & " AND UserKey = " & entityKey)
            End Select

            If l.ErrorCount = 0 Then
                If l.ReturnValue < 0 Then
                    If l.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated. (method: updateDBMemberEmailPrefence code: -1)")
                    ElseIf l.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted. (method: updateDBMemberEmailPrefence code: -2)")
                    End If
                    'bounce back contains invalid message in the log
                End If
            End If
        End If
    End Sub

    'This function will add an activity
    Protected Function addActivity(subject As String, activityDate As DateTime) As Long
        ' The stored procedure's return value is the new activity key. A negative value throws;
        ' when l reports errors, no Return runs and the function yields 0, the default for Long.
        l.RemoveParameters()
        l.AddParameter("@UserKey", userKey, 0, 0)
        l.AddParameter("@CompanyKey", companyKey, 0, 0)
        l.AddParameter("@ActivityDate", activityDate, 0, 0)
        l.AddParameter("@Subject", subject, 0, 0)
        l.ExecNonQuery("sptActivityUpdateEmailMarketing")
        If l.ErrorCount = 0 Then
            If l.ReturnValue < 0 Then
                Throw New Exception("The activity could not be inserted")
            Else
                Return l.ReturnValue
            End If

        End If
    End Function

    ''' <summary>
    ''' Inserts the link, then recomputes the entity's next and last activity. A negative return
    ''' throws before that recompute happens.
    ''' </summary>
    Private Sub addActivityLink(activityKey As Long, entity As String, entityKey As Long)
        l.RemoveParameters()
        l.AddParameter("@ActivityKey", activityKey, 0, 0)
        l.AddParameter("@Entity", entity, 0, 0)
        l.AddParameter("@EntityKey", entityKey, 0, 0)
        l.AddParameter("@Action", "insert", 0, 0)
        l.ExecNonQuery("sptActivityLinkUpdate")
        If l.ErrorCount = 0 Then
            If l.ReturnValue < 0 Then
                Throw New Exception("The activityLink could not be inserted")
            End If
        End If

        updateEntityLatest(entity, entityKey)
    End Sub

    Private Function updateLatest(request As ASObject) As ASObject
        ' initRequest, parms, response and setEndTime are used without being declared here. Both
        ' paths return response, and the latest-activity update runs only for a positive
        ' ActivityKey.
        If initRequest(request, True) Then
            If OverrideNull(parms("ActivityKey"), 0) > 0 Then
                updateLatestByKey(parms("ActivityKey"))
            End If
            setEndTime()
            Return response
        End If
        Return response
    End Function

    ''' <summary>
    ''' Recomputes the latest activities for every entity linked to the activity, one
    ''' updateEntityLatest call per link row.
    ''' </summary>
    Private Sub updateLatestByKey(activityKey As Long)
        l.RemoveParameters()
        l.AddParameter("@ActivityKey", activityKey, 0, 0)
        Dim dt As DataTable = l.ExecuteDataTable("sptActivityGetLinks")
        Dim dr As DataRow
        For Each dr In dt.Rows
            updateEntityLatest(dr("Entity"), dr("EntityKey"))
        Next
    End Sub

    ''' <summary>
    ''' Computes two keys on one DataView. nextKey is the earliest-dated incomplete activity,
    ''' skipping rows with a null ActivityDate. lastKey is the most recently completed activity,
    ''' with ties broken by DateUpdated. A key left at 0 means none was found and is passed through
    ''' DBValue with 0 as its empty value.
    ''' </summary>
    Private Sub updateEntityLatest(entity As String, entityKey As Long)
        'Find the next activity that has no status
        Dim nextKey As Long = 0
        Dim lastKey As Long = 0
        l.RemoveParameters()
        l.AddParameter("@Entity", entity, 0, 0)
        l.AddParameter("@EntityKey", entityKey, 0, 0)
        Dim dv As DataView = l.ExecuteDataView("sptActivityGetAllForEntity")
        dv.Sort = "ActivityDate"
        dv.RowFilter = "ISNULL(Completed, 0) = 0"
        Dim drv As DataRowView
        For Each drv In dv
            If Not IsDBNull(drv("ActivityDate")) Then
                nextKey = drv("ActivityKey")
                Exit For
            End If
        Next

        'Find the last activity
        dv.RowFilter = "ISNULL(Completed, 0) = 1"
        ' Reuses the same view: changing RowFilter and Sort replaces the incomplete-activity view
        ' used above.
        dv.Sort = "DateCompleted DESC, DateUpdated DESC"
        If dv.Count > 0 Then
            lastKey = dv(0)("ActivityKey")
        End If


        l.RemoveParameters()
        l.AddParameter("@Entity", entity, 0, 0)
        l.AddParameter("@EntityKey", entityKey, 0, 0)
        l.AddParameter("@NextKey", DBValue(nextKey, 0), 0, 0)
        l.AddParameter("@LastKey", DBValue(lastKey, 0), 0, 0)
        l.ExecNonQuery("sptActivityUpdateLatest")
    End Sub

#End Region

    'handles all the saving of the response countner for email success rates
    Protected Sub processResponse(ByRef members As Object, type As String, Optional action As String = "", Optional activityKey As Long = -1, Optional forEachClick As Boolean = False, Optional data As Object = Nothing)
        ' Any handler failure is rethrown as a plain Exception whose message carries the inner
        ' message, so the original exception type is not kept. The click case reads MailingName
        ' and MailingDate from data, so data must supply both.
        Try
            Select Case type
                Case EmailMarketingBase.RESPONSE_TYPE_BB
                    bbHandler(members, activityKey, action)
                Case EmailMarketingBase.RESPONSE_TYPE_OO
                    ooHandler(members, activityKey, action)
                Case EmailMarketingBase.RESPONSE_TYPE_CLICK
                    clickHandler(members, activityKey, forEachClick, data("MailingName"), data("MailingDate"))
                Case EmailMarketingBase.RESPONSE_TYPE_OPEN
                    openHandler(members, activityKey)
            End Select

        Catch ex As Exception
            Throw New Exception("Method: processXML Msg: In Exception  LoadXML:  Msg: " & ex.Message & "||0|System")
        End Try
    End Sub

#Region "Response Handlers"
    ''' <summary>
    ''' Acts only on hard or soft bounces that have a member id and an email. The action is compared
    ''' in lowercase: remove, deactivate and delete change the record; "" links the activity and
    ''' sets DoNotEmail; any other action does nothing. Records found without a positive EntityKey
    ''' are skipped.
    ''' </summary>
    Private Sub bbHandler(members As Object, activityKey As Long, action As String)
        Try
            For Each response As ASObject In CType(members, IEnumerable)
                If Not response Is Nothing Then
                    Dim external_marketing_id As String = response("member_id")

                    If external_marketing_id.Length > 0 Then
                        If OverrideBlank(response("email")).Length > 0 Then
                            If OverrideBlank(response("delivery_type")) = "hard" Or OverrideBlank(response("delivery_type")) = "soft" Then
                                Dim mld As DataRow
                                mld = Me.getMailingUserInfo(external_marketing_id, response("email"))
                                If OverrideBlank(mld("EntityKey"), 0, "") > 0 Then
                                    Select Case action.ToLower
                                        Case "remove"
                                            removeDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                        Case "deactivate"
                                            updateDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                        Case "delete"
                                            deleteDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                        Case ""
                                            addActivityLink(activityKey, mld("Entity"), mld("EntityKey"))
                                            updateDBMemberEmailPreference(mld("Entity"), mld("EntityKey"))
                                    End Select
                                Else
                                    Continue For
                                End If
                            End If
                        End If
                    End If

                End If
            Next

        Catch ex As Exception
            Throw New Exception("Method: bbXMLHandler Msg: In Exception Exception XML: " & "  Msg: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as bbHandler, but with no delivery-type filter, so every opt-out that has a member
    ''' id and an email is acted on.
    ''' </summary>
    Private Sub ooHandler(members As Object, activityKey As Long, action As String)
        Try
            For Each response As ASObject In CType(members, IEnumerable)
                If Not response Is Nothing Then
                    Dim external_marketing_id As String = response("member_id")

                    If external_marketing_id.Length > 0 Then
                        If OverrideBlank(response("email")).Length > 0 Then
                            Dim mld As DataRow = Me.getMailingUserInfo(external_marketing_id, response("email"))
                            If OverrideBlank(mld("EntityKey"), 0, "") > 0 Then

                                Select Case action.ToLower
                                    Case "remove"
                                        removeDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                    Case "deactivate"
                                        updateDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                    Case "delete"
                                        deleteDBMember(mld("Entity"), mld("EntityKey"), activityKey)
                                    Case ""
                                        addActivityLink(activityKey, mld("Entity"), mld("EntityKey"))
                                        updateDBMemberEmailPreference(mld("Entity"), mld("EntityKey"))
                                End Select
                            Else
                                Continue For
                            End If
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Method: ooXMLHandler Msg: In Exception Exception XML: " & " Msg: " & ex.Message)

        End Try
    End Sub

    'forEachClick = True will create a activity for each click
    'forEachClick = False will create just one activity for all clicks on the mailing
    Private Sub clickHandler(members As Object, activityKey As Long, forEachClick As Boolean, mailingName As String, mailingDate As DateTime)
        ' With forEachClick, each matched member gets a new activity titled "Click For " plus the
        ' mailing name at the mailing date. Without it, every match links to the activityKey
        ' passed in.
        Try
            Dim mld As DataRow
            For Each response As ASObject In CType(members, IEnumerable)
                If Not response Is Nothing Then
                    Dim external_marketing_id As String = response("member_id")

                    If external_marketing_id.Length > 0 Then
                        If OverrideBlank(response("email")).Length > 0 Then
                            mld = Me.getMailingUserInfo(external_marketing_id, response("email"))
                            If OverrideBlank(mld("EntityKey"), 0, "") > 0 Then
                                If forEachClick Then
                                    activityKey = addActivity("Click For " & mailingName, mailingDate)
                                End If
                                addActivityLink(activityKey, mld("Entity"), mld("EntityKey"))

                            End If
                        End If
                    End If

                End If
            Next


        Catch ex As Exception
            Throw New Exception("Method: clickXMLHandler Msg: In Exception Exception XML: " & "  Msg: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one does not require a non-empty email; the email is passed
    ''' to the lookup as given.
    ''' </summary>
    Private Sub openHandler(members As Object, activityKey As Long)
        Try
            Dim mld As DataRow
            For Each response As ASObject In CType(members, IEnumerable)
                If Not response Is Nothing Then
                    Dim external_marketing_id As String = response("member_id")
                    If external_marketing_id.Length > 0 Then
                        mld = Me.getMailingUserInfo(external_marketing_id, response("email"))
                        If OverrideBlank(mld("EntityKey"), 0, "") > 0 Then
                            addActivityLink(activityKey, mld("Entity"), mld("EntityKey"))
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Method: openXMLHandler Msg: In Exception Exception XML: " & " Msg: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' memberId is a Long, so the string ids the handlers pass are converted on the call, and an id
    ''' that is not numeric fails there. The returned row supplies the Entity and EntityKey that the
    ''' handlers use.
    ''' </summary>
    Private Function getMailingUserInfo(memberId As Long, email As String) As DataRow

        l.RemoveParameters()
        l.AddParameter("CompanyKey", companyKey, 0, 0)
        l.AddParameter("ExternalMarketingKey", memberId, 0, 0)
        l.AddParameter("Email", email, 0, 0)
        Return l.ExecuteDataRow("sptMailingListFindUser")
    End Function


#End Region

    ''' <summary>
    ''' Appends to MessagesEmailMarketing.txt only when AllLogging.txt exists in the application
    ''' base folder, or when ForceWrite is set. Any exception is swallowed, so a logging failure
    ''' never reaches the caller.
    ''' </summary>
    Public Sub LogMessage(ms As String, Optional ForceWrite As Boolean = False)
        Try
            If FileExists(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
                Dim swm As New IO.StreamWriter(AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesEmailMarketing.txt", True)
                swm.WriteLine(ms)
                swm.Close()
                swm = Nothing

            End If

        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace

' Moves one company's mailing members, lists and campaign results between the database and the
' remote mailing web service held in myEmmaWS. The constructor loads the company's setup row,
' which holds the service login and the option flags, unless the caller passes one. The emma
' methods reload it when it is Nothing, build KeyValue arrays for the login and the parameters,
' and call the service. The public methods that take a marketingVendor route to those emma
' methods, and the interface members forward to them with myEmma. emmaProcessCampaigns fetches
' bounce, opt-out, click and open reports, and processXML hands each report to a handler that maps
' remote ids such as "L88" onto tUserLead or tUser rows. initUserList and initDeleteList must run
' before getUserList and getDeleteList, which read the datasets those two fill.
Imports WelneLio.Support
Imports WelneLio.Framework
Imports WelneLio.Framework.EmailMarketing

Imports WelneLio.myEmma

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Text.RegularExpressions

Namespace Framework

Public Class EmailMarketingCore
    Implements IEmailMarketingBase
    ''' <summary>
    ''' One service proxy, built with the object and shared by all of its service calls.
    ''' </summary>
    Private myEmmaWS As New WelneLio.myEmma.emmaRemoteService_Service
    ''' <summary>
    ''' Untyped on purpose: it holds the DataRow from getMailingSetup or whatever object the
    ''' constructor receives. It is read by key ("UserID", "Password", "SystemID", "Initialized",
    ''' "LastSync" and the option flags), so a passed object must answer those keys.
    ''' </summary>
    Private mailingSetup
    ''' <summary>
    ''' Set by getMailingSetup when it finds a row. It stays Nothing when the constructor receives
    ''' emailSystem and getMailingSetup is never called afterwards.
    ''' </summary>
    Private mailingSetupDT As DataTable
    ''' <summary>
    ''' Filled by initUserList and initDeleteList. The getters read Tables(0), so calling them first
    ''' throws a NullReferenceException.
    ''' </summary>
    Private userList, deleteList As DataSet

    Private application As String
    Private d As DAL
    Private u As New Utilities
    Private companyKey, userKey As Int64

    ''' <summary>
    ''' These strings are also the Select keys in makeWSCall, which lower-cases its method before
    ''' matching, and in processXML. They must therefore stay lower case.
    ''' </summary>
    Public Const RESPONSE_TYPE_BB = "bounceback"
    Public Const RESPONSE_TYPE_OO = "optout"
    Public Const RESPONSE_TYPE_CLICK = "click"
    Public Const RESPONSE_TYPE_OPEN = "opens"

    Public Const EMAIL_CALLER_UI = "UI"
    Public Const EMAIL_CALLER_TM = "EmailMarketing - TM"

    ''' <summary>
    ''' Every dispatcher selects on this value. myEmma is the only member, and any other value falls
    ''' through with no work done; getList then returns Nothing.
    ''' </summary>
    Public Enum marketingVendor
        myEmma = 1
    End Enum

    ''' <summary>
    ''' When emailSystem is omitted, getMailingSetup runs at once, so dataAccess must be usable
    ''' here. If the company has no setup row, mailingSetup stays Nothing, and each emma method
    ''' retries the load before calling the service.
    ''' </summary>
    Public Sub New(ByVal dataAccess As DAL, ByVal compKey As Int64, ByVal uKey As Int64, ByVal appCaller As String, Optional ByVal emailSystem As Object = Nothing)
        d = dataAccess
        u = New Utilities
        companyKey = compKey
        userKey = uKey
        If emailSystem Is Nothing Then
            mailingSetup = getMailingSetup()
        Else
            mailingSetup = emailSystem
        End If
        application = appCaller
    End Sub

    ''' <summary>
    ''' lastModified goes through CDate, so it is parsed with the current culture.
    ''' TimeZone.ToLocalTime then treats an unspecified-kind date as UTC, the same basis as the
    ''' GETUTCDATE stamp written by updateLastSync. The default 1901 date selects all of the
    ''' company's members, and rows with a null or blank DEFAULT_Email are left out.
    ''' </summary>
    Public Sub initUserList(Optional ByVal lastModified As String = "01/01/1901") Implements IEmailMarketingBase.initUserList
        d.RemoveParameters()
        '' All Members besides other opt outs
        userList = d.ExecuteDataset(CommandType.Text, "SELECT * FROM vMailingMembers_EMMA " &
                                    "WHERE IGNORE_ALWAYS_CompanyKey = " & companyKey & " " &
                                    "AND Last_Modified > '" & TimeZone.CurrentTimeZone.ToLocalTime(CDate(lastModified)) & "' " &
                                    "AND ISNULL(DEFAULT_Email,'') <> '' ")
    End Sub

    Public Sub initDeleteList(Optional ByVal lastModified As String = "01/01/1901") Implements IEmailMarketingBase.initDeleteList
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@LastSync", u.DBDateValue(CDate(lastModified)))
        deleteList = d.ExecuteDataset("sptMarketingListListDeleteLogGet")
    End Sub

    ''' <summary>
    ''' Returns the EntityKey values of the list's group rows as a String array. These ids are sent
    ''' to the service as the list's members.
    ''' </summary>
    Private Function generateMemberList(ByVal marketingListKey As Integer)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@MarketingListKey", marketingListKey)
        Dim dt As DataTable = d.ExecuteDataTable("sptMarketingListListGetGroups")
        Dim i As Integer
        ' Upper bound Count - 1. For example, 3 rows give slots 0 to 2, and 0 rows give an empty
        ' array, so the caller's Length > 0 test skips the service call.
        Dim retVal(dt.Rows.Count - 1) As String

        For i = 0 To dt.Rows.Count - 1
            retVal.SetValue(dt.Rows(i).Item("EntityKey"), i)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Same shape as generateMemberList, but it reads the list's pending removals from
    ''' sptMarketingListListGetDeletes.
    ''' </summary>
    Private Function generateDeleteList(ByVal marketingListKey As Integer)
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@MarketingListKey", marketingListKey)
        Dim dt As DataTable = d.ExecuteDataTable("sptMarketingListListGetDeletes")
        Dim i As Integer
        Dim retVal(dt.Rows.Count - 1) As String

        For i = 0 To dt.Rows.Count - 1
            retVal.SetValue(dt.Rows(i).Item("EntityKey"), i)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Precondition: initUserList has run.
    ''' </summary>
    Public ReadOnly Property getUserList() As DataTable Implements IEmailMarketingBase.getUserList
        Get
            Return userList.Tables(0)
        End Get
    End Property

    ''' <summary>
    ''' Precondition: initDeleteList has run.
    ''' </summary>
    Public ReadOnly Property getDeleteList() As DataTable Implements IEmailMarketingBase.getDeleteList
        Get
            Return deleteList.Tables(0)
        End Get
    End Property

    ''' <summary>
    ''' Nothing until getMailingSetup has found a setup row.
    ''' </summary>
    Public ReadOnly Property getMailingInfo() As DataTable Implements IEmailMarketingBase.getMailingInfo
        Get
            Return mailingSetupDT
        End Get
    End Property

    ''' <summary>
    ''' Reads mailingSetup directly, so a Nothing setup (no row and no emailSystem) throws here.
    ''' </summary>
    Public ReadOnly Property isInitialized() As Boolean Implements IEmailMarketingBase.isInitialized
        Get
            Return u.DBBool(mailingSetup("Initialized"))
        End Get
    End Property

    ''' <summary>
    ''' The 1901 fallback for a null LastSync equals the default lastModified of initUserList and
    ''' initDeleteList, so a company that has never synced gets its full lists.
    ''' </summary>
    Public ReadOnly Property lastSync() As DateTime Implements IEmailMarketingBase.lastSync
        Get
            Return u.OverrideNull(mailingSetup("LastSync"), "01/01/1901")
        End Get
    End Property

    ''' <summary>
    ''' Returns the raw mailings XML that getMailingList parses.
    ''' </summary>
    Public Function getList(ByVal vendor As marketingVendor) As String
        Select Case vendor
            Case marketingVendor.myEmma
                Return emmaGetMailings()
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Each element goes late-bound to emmaUpdateMember, so it may be a DataRow or any object with
    ''' keys. An exception on one element ends the loop, and the later elements are not sent.
    ''' </summary>
    Public Sub updateMembers(ByVal vendor As marketingVendor, ByVal data As Array)
        Dim i As Integer
        For i = 0 To data.Length - 1
            Select Case vendor
                Case marketingVendor.myEmma
                    emmaUpdateMember(data(i))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Row-by-row version of the Array overload, with the same stop on the first exception that
    ''' emmaUpdateMember rethrows.
    ''' </summary>
    Public Sub updateMembers(ByVal vendor As marketingVendor, ByVal data As DataTable)
        Dim i As Integer
        For i = 0 To data.Rows.Count - 1
            Select Case vendor
                Case marketingVendor.myEmma
                    emmaUpdateMember(data.Rows(i))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Each element must answer "MemberID". A failure other than an unknown member stops the loop.
    ''' </summary>
    Public Sub deleteMembers(ByVal vendor As marketingVendor, ByVal data As Array)
        Dim i As Integer
        For i = 0 To data.Length - 1
            Select Case vendor
                Case marketingVendor.myEmma
                    emmaDeleteMember(data(i))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' DataTable version; each row needs a MemberID column.
    ''' </summary>
    Public Sub deleteMembers(ByVal vendor As marketingVendor, ByVal data As DataTable)
        Dim i As Integer
        For i = 0 To data.Rows.Count - 1
            Select Case vendor
                Case marketingVendor.myEmma
                    emmaDeleteMember(data.Rows(i))
            End Select
        Next
    End Sub

    ''' <summary>
    ''' data must answer MarketingListKey and ListName.
    ''' </summary>
    Public Sub createGroups(ByVal vendor As marketingVendor, ByVal data As Object)
        Select Case vendor
            Case marketingVendor.myEmma
                emmaCreateGroup(data)
        End Select
    End Sub

    ''' <summary>
    ''' data must answer MarketingListKey; it is sent both to the list queries and as the service's
    ''' group id.
    ''' </summary>
    Public Sub updateGroups(ByVal vendor As marketingVendor, ByVal data As Object)
        Select Case vendor
            Case marketingVendor.myEmma
                emmaUpdateGroup(data)
        End Select
    End Sub

    Public Sub addFields(ByVal vendor As marketingVendor)
        Select Case vendor
            Case marketingVendor.myEmma
                emmaAddFields()
        End Select
    End Sub

    ''' <summary>
    ''' Works on data("CompanyKey"), not on the companyKey field, so the caller picks the company
    ''' that gets marked.
    ''' </summary>
    Public Sub updateInitialized(ByVal data) Implements IEmailMarketingBase.updateInitialized
        d.RemoveParameters()
        d.ExecNonQuery(CommandType.Text, "UPDATE tMailingSetup SET Initialized = 1 WHERE CompanyKey = " & data("CompanyKey").ToString)
    End Sub

    ''' <summary>
    ''' The stamp is server UTC time; initUserList converts its cutoff on that basis.
    ''' </summary>
    Public Sub updateLastSync(ByVal data)
        d.RemoveParameters()
        d.ExecNonQuery(CommandType.Text, "UPDATE tMailingSetup SET LastSync = GETUTCDATE() WHERE CompanyKey = " & data("CompanyKey").ToString)
    End Sub

    '' IEmailMarketingBase, as the EmailMarketing job calls it: each member hands on to the myEmma methods above.
    Public Property startTime As DateTime Implements IEmailMarketingBase.startTime

    ''' <summary>
    ''' The mailings of getList keyed by mailing id, each with MailingID, MailingName and MailingDate,
    ''' read from the reply's mailings/mailing elements (mailing_id, name, started_or_finished).
    ''' </summary>
    Public Function getMailingList(ByVal data As Object) As com.TheSilentGroup.Fluorine.ASObject Implements IEmailMarketingBase.getCampaigns
        ' Each mailing element must carry mailing_id, name and started_or_finished children,
        ' otherwise InnerText is read on Nothing and throws.
        Dim doc As New XmlDocument, mailings As New com.TheSilentGroup.Fluorine.ASObject
        doc.LoadXml(getList(marketingVendor.myEmma))
        For Each mailing As XmlElement In doc.SelectNodes("mailings/mailing")
            Dim item As New com.TheSilentGroup.Fluorine.ASObject
            item("MailingID") = mailing("mailing_id").InnerText
            item("MailingName") = mailing("name").InnerText
            item("MailingDate") = mailing("started_or_finished").InnerText
            ' Keyed by id, so a repeated mailing_id keeps the last element read.
            mailings(item("MailingID")) = item
        Next
        Return mailings
    End Function

    Public Sub createGroup(ByVal data As Object) Implements IEmailMarketingBase.createGroup
        createGroups(marketingVendor.myEmma, data)
    End Sub

    Public Sub updateGroups(ByVal data As Object) Implements IEmailMarketingBase.updateGroups
        updateGroups(marketingVendor.myEmma, data)
    End Sub

    ''' <summary>
    ''' Adds and removes: emmaUpdateGroup makes both group-member calls, adding the list's members and
    ''' then removing its pending deletes.
    ''' </summary>
    Public Sub addMembersToGroup(ByVal data As Object) Implements IEmailMarketingBase.addMembersToGroup, IEmailMarketingBase.removeMembersFromGroup
        updateGroups(marketingVendor.myEmma, data)
    End Sub

    ''' <summary>
    ''' editMember adds a member the service does not know yet, so adding is updating one member.
    ''' </summary>
    Public Sub addMember(ByVal data As Object) Implements IEmailMarketingBase.addMember
        ' Wraps the single object in a one-element array so that the Array overload of
        ' updateMembers handles it.
        updateMembers(marketingVendor.myEmma, {data})
    End Sub

    Public Sub updateMember(ByVal data As Object) Implements IEmailMarketingBase.updateMember
        ' data must already be an Array; a single DataRow makes CType throw an
        ' InvalidCastException.
        updateMembers(marketingVendor.myEmma, CType(data, Array))
    End Sub

    Public Sub deleteMember(ByVal data As Object) Implements IEmailMarketingBase.deleteMember
        ' As with updateMember, data must be an Array of objects that answer MemberID.
        deleteMembers(marketingVendor.myEmma, CType(data, Array))
    End Sub

    Public Sub addFields() Implements IEmailMarketingBase.addFields
        addFields(marketingVendor.myEmma)
    End Sub

    '' Begin emma Email Functions
    Private Function emmaGetMailings() As String
        ' Requests the mailings from a fixed literal start date rather than from lastSync.
        Dim startDate As String

        startDate = "2008-01-01"
        Dim retVal As String

        Try
            ' Lazy reload used by each emma method, so an object built without a setup row can
            ' still call the service once a row exists.
            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If
            ' The login goes as a KeyValue array built by getLoginInfo from the setup row.
            retVal = myEmmaWS.getMailings(getLoginInfo(mailingSetup), startDate)
        Catch ex As SoapHeaderException
            ' SoapHeaderException derives from SoapException, so this catch must stay before the
            ' next one to be reached. Both give the same "Email System Error:" text.
            Throw New Exception("Email System Error: " & ex.Message)
        Catch ex As SoapException
            ' Only throw the message emma is sending back.
            Throw New Exception("Email System Error: " & ex.Message)
        Catch ex As Exception
            ' Any other failure, such as a Nothing setup row in getLoginInfo, is rethrown with
            ' only its message.
            Throw New Exception("Error: " & ex.Message)
        End Try

        Return retVal

    End Function

    '' This can be generalized more so that we don't have to pass a DataRow or a Hashtable.....But is there a reason for this?
    Private Sub emmaUpdateMember(ByVal data)
        ' data is a DataRow or a keyed collection such as a Hashtable. Its IGNORE_ALWAYS_MemberID
        ' is the remote id given to editMember, and its remaining keys become the member fields.
        Try
            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If
            Dim memberInfo
            ' Exact type test: a class derived from DataRow fails it and takes the data.keys
            ' branch instead.
            If data.GetType.Equals(GetType(DataRow)) Then
                memberInfo = getMemberInfoDR(data, data.Table.Columns)
            Else
                memberInfo = getMemberInfo(data, data.keys)
            End If
            ' The fourth argument is passed as Nothing.
            Dim response As String = myEmmaWS.editMember(getLoginInfo(mailingSetup), data("IGNORE_ALWAYS_MemberID"), memberInfo, Nothing)

            Select Case response
                Case "U1.live"

                Case "U1.undeleted"

                Case "U2.live"

                Case "U2.undeleted"

                Case "U3.live"

                Case "U3.undeleted"

                Case "U6.live"

                Case "U6.undeleted"

                Case "U7.live"

                Case "U7.undeleted"

                Case "A1"

                Case "A2"

                Case Else

            End Select
        Catch ex As SoapHeaderException
            ' The service's message is first stored on the member's own row (see
            ' updateDBMemberMessage), whether or not it is rethrown below.
            updateDBMemberMessage(data("IGNORE_ALWAYS_MemberID"), ex.Message)
            ' Four messages are tolerated and swallowed, so a batch continues past opted-out
            ' members, emails owned by another member, and invalid addresses. The first is an
            ' exact match and the other three are substring tests.
            If ex.Message <> "Can't update an opted out member" And Not ex.Message.Contains("The member id given is new to emma, but the email address already belongs to another member") _
                And Not ex.Message.Contains("Email exists under another remote id") _
                And Not ex.Message.Contains("you must enter a valid email address") _
            Then
                Throw New Exception(data("DEFAULT_First_Name") & " " + data("DEFAULT_Last_Name") & ": Please check the email field," & data("IGNORE_ALWAYS_MemberID") & " << Exception Message >> ==> " & ex.Message)
            End If
        Catch ex As SoapException
            ' Other SOAP and general errors are rethrown with the member's names, which ends the
            ' calling updateMembers loop.
            Throw New Exception("addMember - MEMBER_ID: " + friendlyMemberID(data("IGNORE_ALWAYS_MemberID")) + "[" + data("DEFAULT_First_Name") + " " + data("DEFAULT_Last_Name") + "] SOAP EXCEPTION: " + RTrim(ex.Message))
        Catch ex As Exception
            Throw New Exception("addMember - MEMBER_ID: " + friendlyMemberID(data("IGNORE_ALWAYS_MemberID")) + "[" + data("DEFAULT_First_Name") + " " + data("DEFAULT_Last_Name") + "] EXCEPTION: " + RTrim(ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' data must answer MemberID for the service call; the error path also reads
    ''' IGNORE_ALWAYS_MemberID.
    ''' </summary>
    Private Sub emmaDeleteMember(ByVal data)
        Try
            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If
            Dim response As String = myEmmaWS.deleteMember(getLoginInfo(mailingSetup), data("MemberID"))

            Select Case response
                Case "1"

                Case Else

            End Select
        Catch ex As Exception
            ' An "does not exist in emma's system" reply is swallowed, so deleting a member the
            ' service does not know is a no-op.
            If Not ex.Message.Contains("does not exist in emma's system") Then
                Throw New Exception("METHOD: deleteMember MEMBER_ID:" + data("IGNORE_ALWAYS_MemberID") + " ERROR: " + ex.Message)
            Else
            End If
        End Try
    End Sub

    ''' <summary>
    ''' MarketingListKey serves as the service's group id and ListName as its name.
    ''' </summary>
    Private Sub emmaCreateGroup(ByVal data)
        Try
            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If
            Dim retVal As String = myEmmaWS.addGroup(getLoginInfo(mailingSetup), data("MarketingListKey"), data("ListName"))
        Catch ex As SoapHeaderException
            ' An "already mapped" reply is ignored, so creating the same group twice is harmless.
            If ex.Message <> "The group id given is already mapped to an emma group. delete it to continue" Then
                Throw New Exception("createGroups - SOAPHEADER EXCEPTION: " & ex.Message)
            End If
        Catch ex As SoapException
            Throw New Exception("createGroups - SOAP EXCEPTION: " & ex.Message & "||0|System")
        Catch ex As Exception
            Throw New Exception("createGroups - EXCEPTION: " & ex.Message & "||0|System")
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing data does nothing. Otherwise the list's members are added first and its pending
    ''' deletes removed second, and each step is skipped when its array is empty.
    ''' </summary>
    Private Sub emmaUpdateGroup(ByVal data)
        Try
            If data IsNot Nothing Then
                If mailingSetup Is Nothing Then
                    mailingSetup = getMailingSetup()
                End If

                ' data("MarketingListKey") is converted late-bound to the Integer parameter.
                Dim memberList = generateMemberList(data("MarketingListKey"))
                If memberList.Length > 0 Then
                    myEmmaWS.addMembersToGroup(getLoginInfo(mailingSetup), memberList, data("MarketingListKey"))
                End If

                ' This step is not reached when the add call throws, so the deletes wait for a
                ' later call.
                Dim deleteList = generateDeleteList(data("MarketingListKey"))
                If deleteList.Length > 0 Then
                    myEmmaWS.deleteMembersFromGroup(getLoginInfo(mailingSetup), deleteList, data("MarketingListKey"))
                End If
            End If
        Catch ex As SoapHeaderException
            ' Recovery for an unmapped group: emmaCreateGroup only creates the group, so the
            ' members are added on a later updateGroups call.
            If ex.Message = "The group id given is not mapped to an emma group." Then
                emmaCreateGroup(data)
            ElseIf ex.Message = "remote keys given do not exist in emma" Then
                ' Recovery for unknown remote ids: findMissingMember pushes each member and adds
                ' them one at a time.
                findMissingMember(data)
            Else
                Throw New Exception("updateMarketingGroups - SOAPHEADER EXCEPTION: " & ex.Message)
            End If
        Catch ex As SoapException
            Throw New Exception("updateMarketingGroups - SOAP EXCEPTION: " & ex.Message & "||0|System")
        Catch ex As Exception
            Throw New Exception("updateMarketingGroups - EXCEPTION: " & ex.Message & "||0|System")
        End Try
    End Sub


    ''' <summary>
    ''' Registers one custom field with the service for each view column that starts with neither
    ''' IGNORE_ nor DEFAULT_. DEFAULT_ columns are instead sent with editMember, with the prefix
    ''' removed, by getMemberInfoDR and getMemberInfo.
    ''' </summary>
    Private Sub emmaAddFields()
        Try
            If mailingSetup Is Nothing Then
                mailingSetup = getMailingSetup()
            End If
            d.RemoveParameters()
            ' WHERE 1 = 2 returns no rows but still carries the view's column schema, which is all
            ' this method needs.
            Dim ds As DataSet = d.ExecuteDataset(CommandType.Text, "SELECT * FROM vMailingMembers_EMMA WHERE 1 = 2")

            If ds.Tables(0).Columns.Count > 0 Then
                Dim response As String
                Dim columnName As String
                For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                    columnName = ds.Tables(0).Columns(i).ColumnName
                    If Not columnName.StartsWith("IGNORE_") And Not columnName.StartsWith("DEFAULT_") Then
                        ' Example: column Home_Phone gives field key "home_phone", and "home
                        ' phone" as both the short title and the display text. The first failing
                        ' field stops the rest.
                        response = myEmmaWS.addField(getLoginInfo(mailingSetup), columnName.ToLower, getFieldInfo(columnName.Replace("_", " ").ToLower, columnName.Replace("_", " ").ToLower))
                    End If
                Next
            End If
        Catch ex As SoapHeaderException
            Throw New Exception("addFields - SOAPHEADER EXCEPTION: " & ex.Message)
        Catch ex As SoapException
            Throw New Exception("addFields - SOAP EXCEPTION: " & ex.Message & "||0|System")
        Catch ex As Exception
            Throw New Exception("addFields - EXCEPTION: " & ex.Message & "||0|System")
        End Try
    End Sub

    ''' <summary>
    ''' Public and part of the interface. When the result is populated it stores the whole table in
    ''' mailingSetupDT and returns row 0; otherwise it returns Nothing and leaves mailingSetupDT
    ''' unchanged.
    ''' </summary>
    Public Function getMailingSetup() As DataRow Implements IEmailMarketingBase.getMailingSetup
        d.RemoveParameters()
        d.AddParameter("@CompanyKey", companyKey)
        Dim ds As DataSet = d.ExecuteDataset("sptMailingSetupGet")
        If d.Populated Then
            mailingSetupDT = ds.Tables(0)
            Return ds.Tables(0).Rows(0)

        Else
            Return Nothing

        End If
    End Function

    ''' <summary>
    ''' Recovery path for emmaUpdateGroup: each id from generateMemberList is looked up in the
    ''' member view, pushed with emmaUpdateMember, and then added to the group alone, so one unknown
    ''' id no longer blocks the whole batch.
    ''' </summary>
    Private Sub findMissingMember(ByVal data)
        Dim dt As DataRow
        ' The values are member ids such as "L88", despite the loop variable's name.
        Dim emailList = generateMemberList(data("MarketingListKey"))
        For Each email In emailList
            Try
                ' Single quotes are doubled for the SQL literal. A missing row skips that id.
                dt = d.ExecuteDataRow(CommandType.Text, "SELECT * FROM vMailingMembers_EMMA " & _
                                      "WHERE IGNORE_ALWAYS_CompanyKey = " & companyKey.ToString & " " & _
                                      "AND IGNORE_ALWAYS_MemberID = '" & email.ToString.Replace("'", "''") & "'")
                If dt IsNot Nothing Then
                    emmaUpdateMember(dt)
                    ' Uses mailingSetup without the Nothing check, relying on emmaUpdateGroup
                    ' having loaded it first.
                    myEmmaWS.addMemberToGroup(getLoginInfo(mailingSetup), email, data("MarketingListKey"))
                End If
            Catch ex As Exception
                ' emmaUpdateMember can swallow an invalid-email error, after which
                ' addMemberToGroup reports an unknown remote key. Both messages are skipped here
                ' so the loop moves on to the next member.
                If Not ex.Message.Contains("The remote key given does not exist in emma") And _
                Not ex.Message.Contains("you must enter a valid email address") Then
                    Throw New Exception("findMissingMember - EXCEPTION: " & ex.Message)
                Else

                End If
            End Try
        Next
    End Sub

    Private Function friendlyMemberID(ByVal value As String) As String
        Return ""
    End Function

    ''' <summary>
    ''' campaign must answer MailingID, MailingName and MailingDate, as the items of getMailingList
    ''' do. Each step runs when its setup flag equals 1, in this order: the BB activity, then
    ''' remove, delete and deactivate, then click, then open. The empty-string ids are only the
    ''' fallback that makeWSCall returns for an unmatched method.
    ''' </summary>
    Public Sub emmaProcessCampaigns(ByVal campaign) Implements IEmailMarketingBase.processCampaigns
        Dim ooMailingID As String = ""
        Dim bbMailingID As String = ""
        Dim openMailingID As String = ""

        Dim bbDoc As New XmlDocument

        Dim activityKey As Int64 = 0

        ' Loaded here because makeWSCall and the handlers read mailingSetup without checking it.
        If mailingSetup Is Nothing Then mailingSetup = getMailingSetup()

        'Get BBs and OOs updated
        If u.OverrideBlank(mailingSetup("AddActivityForBB"), 0, "") = 1 Then
            ' Without AddActivityForBB, activityKey stays 0. The remove, delete and deactivate
            ' actions do not use it.
            activityKey = addActivity("Bounce Backs / OptOuts For " + campaign("MailingName"), CDate(campaign("MailingDate")))
            Dim myStr As String = makeWSCall(bbMailingID, campaign("MailingID"), RESPONSE_TYPE_BB)
            processXML(myStr, RESPONSE_TYPE_BB, "", activityKey)

            myStr = makeWSCall(ooMailingID, campaign("MailingID"), RESPONSE_TYPE_OO)
            processXML(myStr, RESPONSE_TYPE_OO, "", activityKey)
        End If

        ' Each enabled flag fetches the same reports again; with all four flags set, getBounces
        ' runs four times for one campaign.
        If u.OverrideBlank(mailingSetup("BBRemoveFromLists"), 0, "") = 1 Then
            Dim myStr As String = makeWSCall(bbMailingID, campaign("MailingID"), RESPONSE_TYPE_BB)
            processXML(myStr, RESPONSE_TYPE_BB, "remove", activityKey)

            myStr = makeWSCall(ooMailingID, campaign("MailingID"), RESPONSE_TYPE_OO)
            processXML(myStr, RESPONSE_TYPE_OO, "remove", activityKey)
        End If

        If u.OverrideBlank(mailingSetup("BBDelete"), 0, "") = 1 Then
            Dim myStr As String = makeWSCall(bbMailingID, campaign("MailingID"), RESPONSE_TYPE_BB)
            processXML(myStr, RESPONSE_TYPE_BB, "delete", activityKey)

            myStr = makeWSCall(ooMailingID, campaign("MailingID"), RESPONSE_TYPE_OO)
            processXML(myStr, RESPONSE_TYPE_OO, "delete", activityKey)
        End If

        If u.OverrideBlank(mailingSetup("BBDeactivate"), 0, "") = 1 Then
            Dim myStr As String = makeWSCall(bbMailingID, campaign("MailingID"), RESPONSE_TYPE_BB)
            processXML(myStr, RESPONSE_TYPE_BB, "deactivate", activityKey)

            myStr = makeWSCall(ooMailingID, campaign("MailingID"), RESPONSE_TYPE_OO)
            processXML(myStr, RESPONSE_TYPE_OO, "deactivate", activityKey)
        End If

        If u.OverrideBlank(mailingSetup("AddActivityForSentEmail"), 0, "") = 1 Then
        End If


        ' Click and open each create their own activity and overwrite activityKey, so their links
        ' do not share the bounce activity.
        If u.OverrideBlank(mailingSetup("AddActivityForClick"), 0, "") = 1 Then
            activityKey = addActivity("Click For " + campaign("MailingName"), CDate(campaign("MailingDate")))
            Dim myStr As String = makeWSCall(ooMailingID, campaign("MailingID"), RESPONSE_TYPE_CLICK)
            processXML(myStr, RESPONSE_TYPE_CLICK, "", activityKey)
        End If

        If u.OverrideBlank(mailingSetup("AddActivityForOpens"), 0, "") = 1 Then
            activityKey = addActivity("Opened Email For " + campaign("MailingName"), CDate(campaign("MailingDate")))
            Dim myStr As String = makeWSCall(openMailingID, campaign("MailingID"), RESPONSE_TYPE_OPEN)
            processXML(myStr, RESPONSE_TYPE_OPEN, "", activityKey)
        End If

        bbMailingID = ""
        ooMailingID = ""
        openMailingID = ""
    End Sub


    ''' <summary>
    ''' inputXML is returned unchanged when method matches no case. "overview" passes mailingID as
    ''' is, while the four report types wrap it in a mailing_id KeyValue array through getCampaigns.
    ''' </summary>
    Private Function makeWSCall(ByVal inputXML As String, ByVal mailingID As String, ByVal method As String) As String
        Dim returnXMLString As String = inputXML
        Try
            Select Case method.ToLower
                Case RESPONSE_TYPE_BB
                    returnXMLString = myEmmaWS.getBounces(getLoginInfo(mailingSetup), getCampaigns(mailingID))

                Case RESPONSE_TYPE_OO
                    returnXMLString = myEmmaWS.getOptOuts(getLoginInfo(mailingSetup), getCampaigns(mailingID))

                Case RESPONSE_TYPE_CLICK
                    returnXMLString = myEmmaWS.getClicks(getLoginInfo(mailingSetup), getCampaigns(mailingID))

                Case RESPONSE_TYPE_OPEN
                    returnXMLString = myEmmaWS.getOpens(getLoginInfo(mailingSetup), getCampaigns(mailingID))

                Case "overview"
                    returnXMLString = myEmmaWS.getOverview(getLoginInfo(mailingSetup), mailingID)

            End Select
        Catch ex As SoapHeaderException
            Throw New Exception("makeWSCall - SOAPHEADER EXCEPTION: " & ex.Message)
        Catch ex As SoapException
            Throw New Exception("makeWSCall - SOAP EXCEPTION: " & ex.Message & "||0|System")
        Catch ex As Exception
            Throw New Exception("makeWSCall - EXCEPTION: " & ex.Message & "||0|System")
        End Try
        Return returnXMLString
    End Function


    Private Sub processXML(ByRef xml As String, ByVal type As String, Optional ByVal action As String = "", Optional ByVal activityKey As Int64 = -1)
        Dim doc As New XmlDocument()

        Try

            ' An empty or malformed reply makes LoadXml throw an XmlException, which is rethrown
            ' below with the raw XML in the message.
            doc.LoadXml(xml)
            If doc Is Nothing Then
                Select Case type.ToLower
                    Case RESPONSE_TYPE_BB
                        Throw New Exception("Problem loading response for bounce backs")

                    Case RESPONSE_TYPE_OO
                        Throw New Exception("Problem loading response for opt outs")

                    Case RESPONSE_TYPE_CLICK
                        Throw New Exception("Problem loading response for clicks")

                    Case RESPONSE_TYPE_OPEN
                        Throw New Exception("Problem loading response for opens")

                End Select
            Else
                ' Matched without ToLower, unlike the Select above, so type must use the
                ' constants' exact case. Only bounce and opt-out handling uses action.
                Select Case type
                    Case RESPONSE_TYPE_BB
                        bbXMLHandler(doc, activityKey, action)
                    Case RESPONSE_TYPE_OO
                        ooXMLHandler(doc, activityKey, action)
                    Case RESPONSE_TYPE_CLICK
                        clickXMLHandler(doc, activityKey)
                    Case RESPONSE_TYPE_OPEN
                        openXMLHandler(doc, activityKey)

                End Select

            End If

        Catch ex As XmlException
            ' Errors already wrapped by the handlers are wrapped again by these catches, so a
            ' message can carry the XML twice.
            Throw New Exception("Method: processXML Msg: In XmlException Exception  Load XML: " & xml & " Msg: " & ex.Message & "||0|System")

        Catch ex As Exception
            Throw New Exception("Method: processXML Msg: In Exception  LoadXML: " & xml & "  Msg: " & ex.Message & "||0|System")

        End Try

    End Sub

    '' PARAMETER CREATION FUNCTIONS
    Private Function getCampaigns(ByVal mailingId As String)
        ' Returns a one-pair KeyValue array {mailing_id = mailingId}.
        Dim values(,) As String = {{"mailing_id", mailingId}}
        Return buildKeyValue(values)
    End Function

    ''' <summary>
    ''' Maps the setup columns UserID, Password and SystemID onto the service's login, password and
    ''' emma_account_id keys.
    ''' </summary>
    Private Function getLoginInfo(ByVal login)
        Dim values(,) As String = {{"login", login("UserID")}, _
                                   {"password", login("Password")}, _
                                   {"emma_account_id", login("SystemID")}}
        Return buildKeyValue(values)
    End Function

    ''' <summary>
    ''' Columns starting with IGNORE_ are skipped. "DEFAULT_" is removed wherever it appears and the
    ''' name is lower-cased, and a null becomes "". Example: DEFAULT_First_Name → first_name,
    ''' Home_Phone → home_phone.
    ''' </summary>
    Private Function getMemberInfoDR(ByVal data, ByVal Keys)
        ' Filled from index 0 in column order; slots past the last kept column stay Nothing.
        Dim retVal(Keys.Count) As KeyValue
        Dim indx As Integer = 0
        For Each key In Keys
            If Not key.ColumnName.StartsWith("IGNORE_") Then
                Dim kv As New KeyValue
                kv.key = key.ColumnName.Replace("DEFAULT_", "").ToLower
                kv.value = u.OverrideNull(data(key.ColumnName), "")
                retVal.SetValue(kv, indx)
                indx += 1
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Same mapping as getMemberInfoDR, for a collection whose keys are plain strings.
    ''' </summary>
    Private Function getMemberInfo(ByVal data, ByVal Keys)
        Dim retVal(Keys.Count) As KeyValue
        Dim indx As Integer = 0
        For Each key In Keys
            If Not key.StartsWith("IGNORE_") Then
                Dim kv As New KeyValue
                kv.key = key.Replace("DEFAULT_", "").ToLower
                kv.value = u.OverrideNull(data(key), "")
                retVal.SetValue(kv, indx)
                indx += 1
            End If
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Builds the field definition for addField from three pairs, with form_input_type fixed to
    ''' "text". The slots after the third stay Nothing.
    ''' </summary>
    Private Function getFieldInfo(ByVal shortFieldTitle As String, ByVal formDisplayText As String)
        Dim retVal(5) As KeyValue

        Dim values(,) As String = {{"short_field_title", shortFieldTitle}, _
                                   {"form_display_text", formDisplayText}, _
                                   {"form_input_type", "text"}}

        For i As Integer = 0 To values.GetLength(0) - 1
            Dim kv As New KeyValue
            kv.key = values(i, 0)
            kv.value = values(i, 1)
            retVal.SetValue(kv, i)
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Turns an n×2 String array into KeyValue objects, with row i giving key values(i,0) and value
    ''' values(i,1). Example: {{"mailing_id","42"}} gives one KeyValue with key mailing_id and value
    ''' 42.
    ''' </summary>
    Private Function buildKeyValue(ByVal values As Array)
        ' VB bounds are inclusive, so the array has one slot more than the number of rows and the
        ' last slot stays Nothing.
        Dim retVal(values.GetLength(0)) As KeyValue
        For i As Integer = 0 To values.GetLength(0) - 1
            Dim kv As New KeyValue
            kv.key = values(i, 0)
            kv.value = values(i, 1)
            retVal.SetValue(kv, i)
        Next
        Return retVal
    End Function

    '' DATABASE MODIFICATION FUNCTIONS
    Private Sub removeDBMember(ByVal entity As String, ByVal entityKey As Int64, ByVal activityKey As Int64)
        ' A key of 0 or less does nothing. The letter L or U becomes its table name, and any other
        ' letter is sent as "" to sptMarketingListListDelete.
        If entityKey > 0 Then
            Select Case entity
                Case "L"
                    entity = "tUserLead"
                Case "U"
                    entity = "tUser"
                Case Else
                    entity = ""
            End Select
            d.RemoveParameters()
            d.AddParameter("@Entity", entity)
            d.AddParameter("@EntityKey", entityKey)
            d.AddParameter("@UserKey", userKey)
            d.AddParameter("@Application", application)
            d.ExecNonQuery("sptMarketingListListDelete")
            ' Return values -1 and -2 are turned into exceptions; any other value passes.
            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 Then
                    If d.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated.")
                    ElseIf d.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted.")
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes the row behind a bounced or opted-out member: L calls sptUserLeadDelete and U calls
    ''' sptUserDeleteContact. Any other letter runs neither procedure.
    ''' </summary>
    Private Sub deleteDBMember(ByVal entity As String, ByVal entityKey As Int64, ByVal activitykey As Int64)
        If entityKey > 0 Then
            Select Case entity
                Case "L"
                    entity = "tUserLead"
                    d.RemoveParameters()
                    d.AddParameter("@UserLeadKey", entityKey)
                    d.AddParameter("@UserKey", userKey)
                    d.ExecNonQuery("sptUserLeadDelete")

                Case "U"
                    entity = "tUser"
                    d.RemoveParameters()
                    d.AddParameter("@UserKey", entityKey)
                    d.AddParameter("@ModifiedByKey", userKey)
                    d.AddParameter("@Application", application)
                    d.ExecNonQuery("sptUserDeleteContact")
            End Select
            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 And d.ReturnValue <> -15 Then
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' key is the remote id form, a letter plus a number. Example: "U57" writes the message to
    ''' tUser where UserKey = 57. A non-numeric remainder such as "Uabc" exits with nothing written.
    ''' </summary>
    Private Sub updateDBMemberMessage(ByVal key As String, ByVal message As String)
        If key.Length > 0 Then
            Dim entity As String = key.Substring(0, 1)
            Dim entityKey As Int64
            If Not Int64.TryParse(key.Substring(1, key.Length - 1), entityKey) Then
                Exit Sub
            End If

            Select Case entity
                Case "L"
                    d.RemoveParameters()
                    ' Single quotes are doubled so that the message can sit inside the SQL
                    ' literal.
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET MarketingMessage = '" & message.Replace("'", "''") & "' WHERE UserLeadKey = " & entityKey.ToString)
                Case "U"
                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUser SET MarketingMessage = '" & message.Replace("'", "''") & "' WHERE UserKey = " & entityKey.ToString)
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Deactivation: it sets Active = 0 on the lead or user, limited to this company. Letters other
    ''' than L and U run no update.
    ''' </summary>
    Private Sub updateDBMember(ByVal entity As String, ByVal entityKey As Int64, ByVal activityKey As Int64)
        If entityKey > 0 Then

            Select Case entity
                Case "L"
                    entity = "tUserLead"
                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET Active = 0 WHERE CompanyKey = " & companyKey.ToString & " AND UserLeadKey = " & entityKey)

                Case "U"
                    entity = "tUser"
                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUser SET Active = 0 WHERE OwnerCompanyKey = " & companyKey.ToString & " AND UserKey = " & entityKey)

            End Select
            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 Then
                    If d.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated. (method: updateDBMember code: - 1)")
                    ElseIf d.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted. (method: updateDBMember code: - 2)")
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expects a table name (tUserLead or tUser), not a letter; the handlers translate the letter
    ''' before calling it. It sets DoNotEmail = 1 within this company.
    ''' </summary>
    Private Sub updateDBMemberEmailPreference(ByVal entity As String, ByVal entityKey As Int64)
        If entityKey > 0 Then
            Select Case entity
                Case "tUserLead"

                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUserLead SET DoNotEmail = 1 WHERE CompanyKey = " & companyKey.ToString & " AND UserLeadKey = " & entityKey)

                Case "tUser"
                    d.RemoveParameters()
                    d.ExecNonQuery(CommandType.Text, "UPDATE tUser SET DoNotEmail = 1 WHERE OwnerCompanyKey = " & companyKey.ToString & " AND UserKey = " & entityKey)

            End Select
            If d.ErrorCount = 0 Then
                If d.ReturnValue < 0 Then
                    If d.ReturnValue = -1 Then
                        Throw New Exception("The email system could not be updated. (method: updateDBMemberEmailPrefence code: -1)")
                    ElseIf d.ReturnValue = -2 Then
                        Throw New Exception("The email system could not be inserted. (method: updateDBMemberEmailPrefence code: -2)")
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the new activity's key, taken from the procedure's return value, and throws if that
    ''' value is negative. When ErrorCount is not 0 the function ends without a Return, so the
    ''' result is 0.
    ''' </summary>
    Private Function addActivity(ByVal subject As String, ByVal activityDate As DateTime) As Int64
        d.RemoveParameters()

        d.AddParameter("@UserKey", userKey)
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@ActivityDate", activityDate)
        d.AddParameter("@Subject", subject)
        d.ExecNonQuery("sptActivityUpdateEmailMarketing")
        If d.ErrorCount = 0 Then
            If d.ReturnValue < 0 Then
                Throw New Exception("The activity could not be inserted")
            End If
            Return d.ReturnValue
        Else
        End If
    End Function

    Private Sub addActivityLink(ByVal activityKey As Int64, ByVal entity As String, ByVal entityKey As Int64)
        d.RemoveParameters()
        d.AddParameter("@ActivityKey", activityKey)
        d.AddParameter("@Entity", entity)
        d.AddParameter("@EntityKey", entityKey)
        d.AddParameter("@Action", "insert")
        d.ExecNonQuery("sptActivityLinkUpdate")
        If d.ErrorCount = 0 Then
            If d.ReturnValue < 0 Then
                Throw New Exception("The activityLink could not be inserted")
            End If
        End If
    End Sub

    '' XML PROCESSING FUNCTIONS
    Private Sub bbXMLHandler(ByVal memberDoc As XmlDocument, ByVal activityKey As Int64, ByVal action As String)
        ' Walks bounces/member elements. Example: remote_id "L88" gives the letter "L" and
        ' entityKey 88. With action remove, deactivate or delete, the letter goes to
        ' removeDBMember, updateDBMember or deleteDBMember. With action "", the member is linked
        ' to the activity and marked DoNotEmail on tUserLead 88.
        Dim key As String = ""
        Try

            For Each mbr As XmlElement In memberDoc.SelectNodes("bounces/member")
                If mbr IsNot Nothing Then
                    ' A member without a remote_id child throws here, and the catch below wraps it
                    ' with the whole document.
                    Dim sourceKey As String = mbr.SelectSingleNode("remote_id").InnerText
                    If sourceKey.Length > 0 Then
                        Dim entityKey As Int64 = u.OverrideBlank(sourceKey.Substring(1, sourceKey.Length - 1), 0, "")


                        key = sourceKey.ToString.Substring(0, 1)

                        Select Case action.ToLower
                            Case "remove"
                                removeDBMember(key, entityKey, activityKey)
                                Continue For
                            Case "deactivate"
                                updateDBMember(key, entityKey, activityKey)
                                Continue For
                            Case "delete"
                                deleteDBMember(key, entityKey, activityKey)
                                Continue For
                            Case ""

                                'make sure no ts made it in to the system
                                If entityKey > 0 Then
                                    Select Case key
                                        Case "L"
                                            key = "tUserLead"
                                        Case "U"
                                            key = "tUser"
                                    End Select
                                    ' Letters other than L and U stay a single letter, so they get
                                    ' no link and no preference change.
                                    If key = "tUserLead" Or key = "tUser" Then
                                        addActivityLink(activityKey, key, entityKey)
                                        updateDBMemberEmailPreference(key, entityKey)
                                    End If
                                End If
                        End Select

                    End If
                End If
            Next
        Catch ex As XmlException
            Throw New Exception("Method: bbXMLHandler Msg: In XmlException Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        Catch ex As Exception
            Throw New Exception("Method: bbXMLHandler Msg: In Exception Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Same flow as bbXMLHandler for the unsubs/member elements of the opt-out report.
    ''' </summary>
    Private Sub ooXMLHandler(ByVal memberDoc As XmlDocument, ByVal activityKey As Int64, ByVal action As String)
        Dim key As String = ""
        Try
            For Each mbr As XmlElement In memberDoc.SelectNodes("unsubs/member")
                If mbr IsNot Nothing Then
                    Dim sourceKey As String = mbr.SelectSingleNode("remote_id").InnerText
                    If sourceKey.Length > 0 Then
                        Dim entityKey As Int64 = u.OverrideBlank(sourceKey.Substring(1, sourceKey.Length - 1), 0, "")

                        key = sourceKey.ToString.Substring(0, 1)

                        Select Case action.ToLower
                            Case "remove"
                                removeDBMember(key, entityKey, activityKey)
                                Continue For
                            Case "deactivate"
                                updateDBMember(key, entityKey, activityKey)
                                Continue For
                            Case "delete"
                                deleteDBMember(key, entityKey, activityKey)
                                Continue For
                            Case ""
                                If entityKey > 0 Then
                                    Select Case key
                                        Case "L"
                                            key = "tUserLead"
                                        Case "U"
                                            key = "tUser"
                                    End Select

                                    If key = "tUserLead" Or key = "tUser" Then
                                        addActivityLink(activityKey, key, entityKey)
                                        updateDBMemberEmailPreference(key, entityKey)
                                    End If
                                End If

                        End Select

                    End If
                End If
            Next
        Catch ex As XmlException
            Throw New Exception("Method: ooXMLHandler Msg: In XmlException Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        Catch ex As Exception
            Throw New Exception("Method: ooXMLHandler Msg: In Exception Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Click report: it only links each clicking member to the activity and leaves their email
    ''' preference unchanged.
    ''' </summary>
    Private Sub clickXMLHandler(ByVal memberDoc As XmlDocument, ByVal activityKey As Int64)
        Dim key As String = ""

        Try
            For Each mbr As XmlElement In memberDoc.SelectNodes("clicks/member")
                If mbr IsNot Nothing Then
                    Dim sourceKey As String = mbr.SelectSingleNode("remote_id").InnerText
                    If sourceKey.Length > 0 Then
                        Dim entityKey As Int64 = u.OverrideBlank(sourceKey.Substring(1, sourceKey.Length - 1), 0, "")


                        key = sourceKey.ToString.Substring(0, 1)
                        ' Unlike the bounce and opt-out handlers, a letter other than L or U is
                        ' not filtered here and reaches addActivityLink unchanged.
                        If entityKey > 0 Then
                            Select Case key
                                Case "L"
                                    key = "tUserLead"
                                Case "U"
                                    key = "tUser"
                            End Select
                            addActivityLink(activityKey, key, entityKey)
                        End If
                    End If
                End If
            Next
        Catch ex As XmlException
            Throw New Exception("Method: clickXMLHandler Msg: In XmlException Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        Catch ex As Exception
            Throw New Exception("Method: clickXMLHandler Msg: In Exception Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Open report: the same flow as clickXMLHandler, over the opens/member elements.
    ''' </summary>
    Private Sub openXMLHandler(ByVal memberDoc As XmlDocument, ByVal activityKey As Int64)
        Dim key As String = ""
        Try
            For Each mbr As XmlElement In memberDoc.SelectNodes("opens/member")
                If mbr IsNot Nothing Then
                    Dim sourceKey As String = mbr.SelectSingleNode("remote_id").InnerText
                    If sourceKey.Length > 0 Then
                        Dim entityKey As Int64 = u.OverrideBlank(sourceKey.Substring(1, sourceKey.Length - 1), 0, "")


                        key = sourceKey.ToString.Substring(0, 1)
                        If entityKey > 0 Then
                            Select Case key
                                Case "L"
                                    key = "tUserLead"
                                Case "U"
                                    key = "tUser"
                            End Select
                            addActivityLink(activityKey, key, entityKey)
                        End If
                    End If
                End If
            Next
        Catch ex As XmlException
            Throw New Exception("Method: openXMLHandler Msg: In XmlException Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        Catch ex As Exception
            Throw New Exception("Method: openXMLHandler Msg: In Exception Exception XML: " & memberDoc.OuterXml & "  Msg: " & ex.Message)

        End Try
    End Sub

End Class

End Namespace

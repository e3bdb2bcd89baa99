' Keeps a per-entity session as a small XML document whose root holds one uppercase-named element
' per key, loaded from and saved to the database through the sptSessionGet and sptSessionUpdate
' procedures. Load fills the document and, for a "user" entity, also fills two child DBSession
' instances holding the rights and the language strings. SetValue edits elements and sets a dirty
' flag that Save checks, so changes reach the database only when Save is called after them. The
' typed Session overloads and the many read-only properties read keys back with fallback values.
Namespace Framework
Public Class DBSession
  ''' <summary>
  ''' In-memory session document, with moRootNode as its root; every key lookup and write works on
  ''' this root's direct children.
  ''' </summary>
  Dim moDOMDoc As System.Xml.XmlDocument
  Dim moRootNode As System.Xml.XmlElement
  ''' <summary>
  ''' Entity name and key that Save writes under; Load and RemoveAll set them, and Save does nothing
  ''' while the key is 0.
  ''' </summary>
  Public msEntity As String = "user"
  Public mlEntityKey As Long = 0

  ''' <summary>
  ''' Child sessions read by Right and the Lang functions; Load replaces both with empty instances
  ''' before it decides whether to fill them.
  ''' </summary>
  Dim rights As DBSession
  Dim strings As DBSession

  ''' <summary>
  ''' Dirty flag: set by SetValue and RemoveAll, and cleared by Init, Load and a successful Save.
  ''' </summary>
  Dim mbChanged As Boolean = False
  Const ksSessionTextName As String = "DBSession_SessionXMLDoc"
  Public hasRights As Boolean = False

  ''' <summary>
  ''' Resets to an empty SESSION root and clears the dirty flag; Load uses this for missing, empty
  ''' or unparsable data.
  ''' </summary>
  Private Sub Init()
    moDOMDoc = New Xml.XmlDocument
    moDOMDoc.LoadXml("<SESSION></SESSION>")
    moRootNode = moDOMDoc.DocumentElement
    mbChanged = False
  End Sub

  ''' <summary>
  ''' Counts the root's child nodes, which is the number of stored keys while only SetValue adds to
  ''' the document.
  ''' </summary>
  Public Function Count() As Long
    Return moRootNode.ChildNodes.Count
  End Function

  Public Function SessionText() As String
    Return moDOMDoc.OuterXml
  End Function

  Public Sub New()
    Init()
  End Sub

  ''' <summary>
  ''' Returns a separate XmlDocument and leaves this instance's own document alone; when no row or
  ''' no data comes back, the result is an empty element named after Entity, for example an empty
  ''' "user" element.
  ''' </summary>
  Public Function LoadEntity(Entity As String, EntityKey As Long) As Xml.XmlDocument
    Dim dal As New Support.DAL
    Dim util As New Support.Utilities
    Dim oRow As DataRow
    Dim xmlDoc As New System.Xml.XmlDocument

    xmlDoc = New System.Xml.XmlDocument
    dal.Parameters.Clear()
    dal.AddParameter("@Entity", Entity)
    dal.AddParameter("@EntityKey", EntityKey)
    oRow = dal.ExecuteDataRow("sptSessionGet")
    If dal.Populated Then
      'Turn the Session(Data -- varchar(max)) value into an XML Document
      If util.OverrideNull(oRow("Data"), "") = "" Then
        xmlDoc.LoadXml("<" & Entity & "/>")
      Else
        xmlDoc.LoadXml(util.OverrideNull(oRow("Data"), ""))
      End If
    Else
      xmlDoc.LoadXml("<" & Entity & "/>")
    End If
    ' Side effect: a "user" lookup also reloads this instance's rights and strings sessions for
    ' the same key.
    If Entity = "user" Then
      '--- Get User Rights
      rights = New DBSession
      rights.Load("rights", EntityKey)
      strings = New DBSession
      strings.Load("strings", EntityKey)
    End If

    Return xmlDoc
  End Function

  ''' <summary>
  ''' Writes the given document straight away, without checking the dirty flag or a zero key as Save
  ''' does.
  ''' </summary>
  Public Sub SaveEntity(Entity As String, EntityKey As Long, Data As Xml.XmlDocument)
    Dim dal As New Support.DAL
    Dim fxn As New Support.Functions

    dal.AddParameter("@Entity", Entity)
    dal.AddParameter("@EntityKey", EntityKey)
    dal.AddParameter("@Data", Data.OuterXml)
    dal.ExecNonQuery("sptSessionUpdate")

  End Sub

  '"LoadUser" is just a user-restricted option of another Load option, allows tracking of ALL modified sessions
  Public Sub LoadUser(UserKey As Long, Optional ForceDBLoad As Boolean = False)
    Load("user", UserKey, ForceDBLoad)
  End Sub

  ''' <summary>
  ''' ForceDBLoad is accepted but not read; every call queries the database.
  ''' </summary>
  Public Sub Load(Entity As String, EntityKey As Long, Optional ForceDBLoad As Boolean = False)
    Dim dal As New Support.DAL
    Dim util As New Support.Utilities
    Dim oRow As DataRow

    msEntity = Entity
    mlEntityKey = EntityKey

    dal.AddParameter("@Entity", msEntity)
    dal.AddParameter("@EntityKey", mlEntityKey)
    oRow = dal.ExecuteDataRow("sptSessionGet")

    ' Both child sessions start empty, so Right returns False and the Lang functions return ""
    ' unless the user branch below fills them.
    rights = New DBSession
    strings = New DBSession

    If dal.Populated Then
      'Turn the Session(Data -- varchar(max)) value into an XML Document
      If util.OverrideNull(oRow("Data"), "") = "" Then
        Init()
      Else
        Try
          moDOMDoc.LoadXml(oRow("Data"))
          moRootNode = moDOMDoc.DocumentElement

          'Get User Rights
          If Entity = "user" Then
            ' The child loads use "rights" and "strings" as their entity, so they do not fetch
            ' further child sessions of their own.
            rights.Load("rights", EntityKey)
            strings.Load("strings", EntityKey)
            ' hasRights is only ever set to True here; a later Load that fails does not set it
            ' back to False.
            hasRights = True
          End If

        Catch ex As Exception
          'The db and CM have drifted such that I can't load this session
          'Most likely the Configuration section has been changed
          'just force the user to reload.
          Init()
        End Try
      End If
    Else
      Init()
    End If
    ' Clears the flag so that a freshly loaded session is not written back unless it is modified
    ' afterwards.
    mbChanged = False
  End Sub

  Public Sub Save()
    Dim dal As New Support.DAL
    Dim fxn As New Support.Functions

    If mlEntityKey = 0 Then Return

    'Save XML currently is AppVariables style
    If mbChanged = True Then
      dal.AddParameter("@Entity", msEntity)
      dal.AddParameter("@EntityKey", mlEntityKey)
      dal.AddParameter("@Data", moDOMDoc.OuterXml)
      dal.ExecNonQuery("sptSessionUpdate")
      mbChanged = False
    End If
  End Sub

  ''' <summary>
  ''' Keys are uppercased and used as an XPath child name, so lookups ignore case but a key must be
  ''' a valid XML name; for example, SetValue("theme", 3) stores a THEME element holding "3".
  ''' </summary>
  Public Sub SetValue(ByVal sKey As String, ByVal oValue As Object, Optional wrapInCDATA As Boolean = False)
    Dim oData As Xml.XmlElement
    Dim oCData As Xml.XmlCDataSection
    Dim oData2 As Xml.XmlCDataSection

    oData = moRootNode.SelectSingleNode(UCase(sKey))
    If oData Is Nothing Then
      oData = moDOMDoc.CreateElement(UCase(sKey))
      If Not wrapInCDATA Then
        oData.InnerText = oValue
      Else
        oCData = moDOMDoc.CreateCDataSection(oValue.ToString)
        oData.AppendChild(oCData)
      End If
      moRootNode.AppendChild(oData)
      mbChanged = True
    Else
      ' The comparison uses InnerText, which includes CDATA content, so only a real value change
      ' gets past this test; re-setting the same value with wrapInCDATA False leaves any existing
      ' CDATA in place.
      If oData.InnerText <> CStr(oValue) Then
        'remove the old CDATA formatting, if it exists.
        If oData.ChildNodes.Count > 0 Then
          If oData.FirstChild.NodeType = Xml.XmlNodeType.CDATA Then
            oData.RemoveChild(oData.FirstChild)
          End If
        End If
        'reapply or remove the CDATA formatting
        If Not wrapInCDATA Then
          oData.InnerText = oValue
        Else
          ' Clearing InnerText removes the remaining text children, so the element ends up holding
          ' only the new CDATA section.
          oData.InnerText = ""
          oCData = moDOMDoc.CreateCDataSection(oValue.ToString)
          oData.AppendChild(oCData)
        End If
        mbChanged = True
      Else
        'The value hasn't change but if we're using the wrapInCDATA override
        '  we need to make sure that the XML is in the correct format.
        Dim conversionRequired As Boolean
        ' When the value is the same, this branch only converts plain text to CDATA, and it marks
        ' the session dirty because the stored XML changes.
        If wrapInCDATA Then
          If oData.ChildNodes.Count = 0 Then
            conversionRequired = True
          Else
            If oData.FirstChild.NodeType <> Xml.XmlNodeType.CDATA Then
              conversionRequired = True
            End If
          End If
          If conversionRequired Then
            oData.InnerText = ""
            oData2 = moDOMDoc.CreateCDataSection(oValue.ToString)
            oData.AppendChild(oData2)
            mbChanged = True
          End If
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' A missing key and an empty element both give "", which is why every typed overload below
  ''' treats length 0 as absent.
  ''' </summary>
  Public Function Session(sKey As String) As String
    Dim oData As Xml.XmlElement

    oData = moRootNode.SelectSingleNode(UCase(sKey))
    If oData Is Nothing Then
      Return ""
    Else
      Return oData.InnerText
    End If
  End Function

  Public Function Session(sKey As String, OverrideBlank As Boolean) As Boolean
    Dim sValue As String = Session(sKey)

    If sValue.Length = 0 Then
      Return OverrideBlank
    ElseIf sValue.ToUpper = "TRUE" Or sValue.ToUpper = "FALSE" Then
      Return CBool(sValue)
    ElseIf sValue.Trim = "1" Then
      Return True
    ElseIf sValue.Trim = "0" Then
      Return False
    Else
      Return OverrideBlank
    End If
  End Function

  Public Function Session(sKey As String, OverrideBlank As Long) As Long
    Dim sValue As String = Session(sKey)

    If sValue.Length = 0 Then
      Return OverrideBlank
    ElseIf IsNumeric(sValue) Then
      Return CLng(sValue)
    Else
      Return OverrideBlank
    End If
  End Function

  Public Function Session(sKey As String, OverrideBlank As Double) As Double
    Dim sValue As String = Session(sKey)

    If sValue.Length = 0 Then
      Return OverrideBlank
    ElseIf IsNumeric(sValue) Then
      Return CDbl(sValue)
    Else
      Return OverrideBlank
    End If
  End Function

  Public Function Session(sKey As String, OverrideBlank As String) As String
    Dim sValue As String

    sValue = Session(sKey)

    If sValue.Length = 0 Then
      Return OverrideBlank
    Else
      Return sValue
    End If
  End Function

  ''' <summary>
  ''' Uses the same parsing as the Boolean Session overload, but on the rights session and with
  ''' False as the fixed default.
  ''' </summary>
  Public Function Right(sKey As String) As Boolean
    Dim sValue As String

    sValue = rights.Session(sKey)

    If sValue.Length = 0 Then
      Return False
    ElseIf sValue.ToUpper = "TRUE" Or sValue.ToUpper = "FALSE" Then
      Return CBool(sValue)
    ElseIf sValue.Trim = "1" Then
      Return True
    ElseIf sValue.Trim = "0" Then
      Return False
    Else
      Return False
    End If
  End Function

  'used to clear the session away
  Public Function RemoveAll(Entity As String, EntityKey As Long)
    ' Resets the document and sets the dirty flag, so the next Save writes an empty SESSION
    ' document under this entity and key.
    Me.msEntity = Entity
    Me.mlEntityKey = EntityKey

    Init()
    mbChanged = True

  End Function

  'used for global loading to be an ESD member from Sharepoint
  Public ReadOnly Property Authentication As String
    Get
      Dim enc As New Support.Encryptor()
      ' The plain text is the user and company keys joined by a pipe, for example "42|7".
      Return enc.Encrypt(UserKey & "|" & CompanyKey, "YOUR_ENCRYPTION_KEY")
    End Get
  End Property

  Public Function HasCustomization(sModName As String) As Boolean
    Dim sValue As String = Session("LoggedCustomizations")

    If sValue.Length = 0 Then
      Return False
    ElseIf InStr(sValue, sModName) > 0 Then
      Return True
    Else
      Return False
    End If
  End Function

  Public ReadOnly Property AcctEditAnytime As Boolean
    Get
      Return Session("accteditanytime", False)
    End Get
  End Property

  Dim mlCompanyKey As Long = 0
  Public ReadOnly Property CompanyKey As Long
    Get
      ' Only a nonzero key is cached, so while the session lacks LoggedCompanyKey, every read
      ' queries the document again.
      If mlCompanyKey = 0 Then mlCompanyKey = Session("LoggedCompanyKey", 0L)
      Return mlCompanyKey
    End Get
  End Property

  Dim mlUserKey As Long = 0
  Public ReadOnly Property UserKey As Long
    Get
      If mlUserKey = 0 Then mlUserKey = Session("LoggedUserKey", 0L)
      Return mlUserKey
    End Get
  End Property

  Dim mlCulture As Integer = 0
  Public ReadOnly Property Culture As Integer
    Get
      ' The first result is cached, including the 1033 fallback, so a Culture key set later is not
      ' seen by this instance.
      If mlCulture = 0 Then
        If Session("Culture").Length > 0 Then
          mlCulture = Session("Culture")
          Return Session("Culture")
        Else
          mlCulture = 1033
          Return 1033
        End If
      Else
        Return mlCulture
      End If
    End Get
  End Property

  Public ReadOnly Property CurrencySymbol As String
    Get
      ' Builds the culture from the Culture identifier on each read.
      Dim ci As New System.Globalization.CultureInfo(Culture)
      Return ci.NumberFormat.CurrencySymbol
    End Get
  End Property

  Public ReadOnly Property ProjectKey As Long
    Get
      Return Session("ProjectKey", 0L)
    End Get
  End Property

  Public ReadOnly Property Theme As Long
    Get
      Return Session("Theme", 0L)
    End Get
  End Property
#Region "General Ledger properties"
  Public ReadOnly Property RequireGLAccounts As Boolean
    Get
      ' These flags are True only for an exact "1"; "true" or " 1" reads as False, unlike the
      ' Boolean Session overload.
      If Session("GL_RequireGLAccounts") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseGLCompanies As Boolean
    Get
      If Session("GL_UseGLCompany") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireGLCompanies As Boolean
    Get
      If Session("GL_RequireGLCompany") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseOffices As Boolean
    Get
      If Session("GL_UseOffice") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireOffices As Boolean
    Get
      If Session("GL_RequireOffice") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseDepartments As Boolean
    Get
      If Session("GL_UseDepartment") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireDepartments As Boolean
    Get
      If Session("GL_RequireDepartment") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseItems As Boolean
    Get
      If Session("GL_UseItems") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireItems As Boolean
    Get
      If Session("GL_RequireItems") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseTasks As Boolean
    Get
      If Session("GL_UseTasks") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireTasks As Boolean
    Get
      If Session("GL_RequireTasks") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseClasses As Boolean
    Get
      If Session("GL_UseClasses") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property RequireClasses As Boolean
    Get
      If Session("GL_RequireClasses") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property GLClosedDate As String
    Get
      Return Session("GL_GLClosedDate")
    End Get
  End Property
  Public ReadOnly Property GLFirstMonth As Long
    Get
      ' Falls back to 1 when FirstMonth is missing or not numeric.
      Return Session("FirstMonth", 1L)
    End Get
  End Property

#End Region

  Public ReadOnly Property ProductVersion As String
    Get
      ' An empty or missing LoggedProductVersion yields "CM".
      If Session("LoggedProductVersion").Length = 0 Then Return "CM" Else Return Session("LoggedProductVersion")
    End Get
  End Property
  Public ReadOnly Property ClientVendorLogin As Boolean
    Get
      Return Session("ClientVendorLogin", False)
    End Get
  End Property

  '*** Returns POLimit from SharePoint
  Public ReadOnly Property POLimit As Double
    Get
      ' Returns 0 when the key is missing or not numeric; POLimit, IOLimit and BCLimit all follow
      ' the same rule.
      Return Session("LoggedPOLimit", 0.0R)
    End Get
  End Property

  '*** Returns IOLimit from SharePoint
  Public ReadOnly Property IOLimit As Double
    Get
      Return Session("LoggedIOLimit", 0.0R)
    End Get
  End Property

  '*** Returns BCLimit from SharePoint
  Public ReadOnly Property BCLimit As Double
    Get
      Return Session("LoggedBCLimit", 0.0R)
    End Get
  End Property

  '*** Returns Logged user Time Zone Index
  Public ReadOnly Property TimeZoneIndex As Long
    Get
      Dim util As New Support.Utilities
      ' Nests the fallbacks in order: the session's LoggedTimeZoneIndex, then the
      ' SystemTimeZoneIndex app setting, then 35.
      Return util.OverrideBlank(Session("LoggedTimeZoneIndex"), util.OverrideBlank(util.GetAppSetting("SystemTimeZoneIndex"), 35L))
    End Get
  End Property

  Public ReadOnly Property UserName As String
    Get
      ' With both name keys missing, the result is a single space.
      Return Session("LoggedFirstName") & " " & Session("LoggedLastName")
    End Get
  End Property

  Public ReadOnly Property UserEmail As String
    Get
      Return Session("LoggedEmail")
    End Get
  End Property

  Public Function SystemEmail(Optional CMAccount As String = "do-not-reply@mailer.example") As String
    ' Falls back to the CMAccount argument when SystemEmail is empty or missing.
    If Session("SystemEmail").Length > 0 Then Return Session("SystemEmail") Else Return CMAccount
  End Function
#Region "Feature flags"
  Public ReadOnly Property UseCompanyFolders As Boolean
    Get
      If Session("UseCompanyFolders") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseContactFolders As Boolean
    Get
      If Session("UseContactFolders") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseLeadFolders As Boolean
    Get
      If Session("UseLeadFolders") = "1" Then Return True Else Return False
    End Get
  End Property
  Public ReadOnly Property UseActivityFolders As Boolean
    Get
      If Session("UseActivityFolders") = "1" Then Return True Else Return False
    End Get
  End Property

  Public ReadOnly Property UseOppFolders As Boolean
    Get
      If Session("UseOppFolders") = "1" Then Return True Else Return False
    End Get
  End Property

  Public ReadOnly Property RestrictToGLCompany As Boolean
    Get
      If Session("RestrictToGLCompany") = "1" Then Return True Else Return False
    End Get
  End Property
#End Region
  Public ReadOnly Property ShowICTSetup As Boolean
    Get
      If Session("ShowICTSetup") = "1" Then Return True Else Return False
    End Get
  End Property
#Region "Language Stuff"
  Public Function LangS(ByVal StringID As String) As String
    ' String lookups read the strings child session, with the prefix added to the ID, for example
    ' "LangS_Save"; they return "" when no user strings were loaded.
    Return strings.Session("LangS_" & StringID)
  End Function

  Public Function LangP(ByVal StringID As String) As String
    Return strings.Session("LangP_" & StringID)
  End Function

  Public Function LangDD(ByVal StringID As String) As String
    Dim util As New Support.Utilities
    ' Reads the stored LangDD_ entry and hands it to DDBuildDropDown with "|" as the separator
    ' argument.
    Return util.DDBuildDropDown(strings.Session("LangDD_" & StringID), "|", "")
  End Function

  Public Function UseDD(ByVal StringID As String) As Boolean
    'Returns true if the string should use a dropdown instead of text input.
    If Len(strings.Session("LangDD_" & StringID)) = 0 Then
      Return False
    Else
      Return True
    End If
  End Function
#End Region

End Class
End Namespace

Imports com.TheSilentGroup.Fluorine
Imports System.Data
Imports System.IO
Imports System.Web
Imports System.Security
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports WelneLio.Framework
Imports WelneLio.Framework.Converters
Imports WelneLio.Framework.FLog
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Web.UI.WebControls
Namespace Support
Partial Public Class Utilities
    Dim moDVRollup As DataView
    Dim moDVChild As DataView
    Public Const ChilkatUnlockCode As String = "CHILKAT_UNLOCK_CODE"    'Zip File Library
    Public Function getChilkatUnlockCode() As String
        Return ChilkatUnlockCode
    End Function
    ''' <summary>
    ''' Nothing and DBNull become empty through OverrideNull. Replace here is this class's own
    ''' Replace, so each step is a plain case-sensitive String.Replace. By default both single and
    ''' double quotes become \', so the text can sit inside a single-quoted script string. With
    ''' bReplaceByBlank, both quote kinds are removed instead. Semicolons are then dropped and CRLF
    ''' pairs become &lt;br&gt;. Example: It's "ok"; becomes It\'s \'ok\'.
    ''' </summary>
    Public Function JSSafe(ByVal oVal As Object, Optional bReplaceByBlank As Boolean = False) As String
        Dim s As String
        If bReplaceByBlank Then
            s = Replace(OverrideNull(oVal), "'", "")
            s = Replace(s, """", "")
        Else
            s = Replace(OverrideNull(oVal), "'", "\'")
            s = Replace(s, """", "\'")
        End If
        s = Replace(s, ";", "")
        s = Replace(s, vbCrLf, "<br>")
        Return s
    End Function
    ''' <summary>
    ''' Error list for this instance. ErrorAdd and the validators below append to it, ErrorCount and
    ''' ErrorGetHTML read it, and only ErrorClearAll empties it, so messages pile up across calls on
    ''' the same instance until cleared.
    ''' </summary>
    Private arrErrors As New ArrayList
    Dim moDataView As DataView
    Dim Data As DataTable
    ''' <summary>
    ''' Culture holder reassigned by each parsing and formatting method before use; no method relies
    ''' on a value left here by another.
    ''' </summary>
    Dim ci As CultureInfo
    ''' <summary>
    ''' Returns Nothing for Nothing, empty or unparsable text. For a Date, Nothing is the default
    ''' value (midnight, 1 January of year 1), so callers must compare against that rather than test
    ''' for null. A CultureIndex of -1 means LCID 1033 (en-US), under which "03/04/2020" parses as
    ''' March 4. AllowWhiteSpaces lets surrounding and extra inner spaces through.
    ''' </summary>
    Public Function ParseStringToDate(ByVal sDate As String, Optional ByVal CultureIndex As Short = -1) As Date
        If sDate Is Nothing Then Return Nothing
        If sDate.Length = 0 Then Return Nothing
        If CultureIndex = -1 Then CultureIndex = 1033
        ci = New CultureInfo(CultureIndex)
        Try
            Return Date.Parse(sDate, ci, DateTimeStyles.AllowWhiteSpaces)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns a page's rendered HTML as text. When the current request's path contains "/api/",
    ''' the page is fetched over HTTP from the PublicSiteAddress setting instead; EndsWith adds the
    ''' joining slash, so a setting "root" and page "mail/body.aspx" give "root/mail/body.aspx".
    ''' Otherwise the page is executed in-process. HttpContext.Current must exist, or the first
    ''' access to h throws.
    ''' </summary>
    Public Function RenderPage(pageLocation As String) As String

        Dim h As HttpContext = HttpContext.Current
        If h.Request.FilePath.Contains("/api/") Then
            'it is showing the entire pathlocation path
            'then it gets the base pagelocation
            Return RenderPageFromDifferentDomain(EndsWith(OverrideBlank(GetAppSetting("PublicSiteAddress")), "/") + pageLocation)
        End If
        Dim sb As StringBuilder = New StringBuilder(1024)
        ' Server.Execute runs the page inside the current request but sends its output to the
        ' writer over sb rather than to the response, so the markup can be returned as a string.
        ' The 1024 is only the initial buffer size.
        h.Server.Execute(pageLocation, New System.Web.UI.HtmlTextWriter(New StringWriter(sb)))
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Downloads a URL and returns the body as one string. Only WebException is caught; it is
    ''' turned into an HTML message instead of being thrown, so a caller sees failure only by the
    ''' text it gets back. Any other exception type propagates to the caller.
    ''' </summary>
    Public Function RenderPageFromDifferentDomain(url As String) As String
        Try
            ' ServicePointManager.SecurityProtocol is process-wide, so this assignment also
            ' applies to every later outgoing request in the application, not just this one.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
            Dim request As WebRequest = WebRequest.Create(url)
            Dim response As WebResponse = request.GetResponse()
            Dim dataStream As Stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim sb As StringBuilder = New StringBuilder()
            Dim line As String
            ' Lines are appended with no separator, so the line breaks of the response are lost: a
            ' body of "a", CRLF, "b" comes back as "ab". The final ReadLine returns Nothing and
            ' ends the loop.
            Do
                line = reader.ReadLine()
                If Not line Is Nothing Then
                    sb.Append(line)
                End If
            Loop Until line Is Nothing
            reader.Close()
            Return sb.ToString()
        Catch wex As WebException
            Dim strError As String = "There was an error generating the body of this email. In order to clear up this error, please send this message and the URL below to support@helpdesk.example<br><br>"
            If wex.Response IsNot Nothing Then
                ' The server's error body, when there is one, and the exception message below are
                ' both passed through Encrypt with Hex True before being placed in the message.
                ' Only the URL is appended as readable text.
                strError = strError & Encrypt(New StreamReader(wex.Response.GetResponseStream()).ReadToEnd(), True)
            End If
            strError = strError & "<br>" & Encrypt(wex.Message, True)
            strError = strError & "<br> URL: " & url
            Return strError
        End Try

    End Function


    ''' <summary>
    ''' Formats a date-like value with FormatString, default "MM/dd/yy", so 7 March 2024 becomes
    ''' "03/07/24". Nothing, DBNull and anything IsDate rejects all give "". In a .NET custom format
    ''' the "/" stands for the culture's date separator.
    ''' </summary>
    Public Function ShortDate(ByVal sVal As Object, Optional ByVal FormatString As String = "MM/dd/yy") As String
        If IsNothing(sVal) Then Return ""
        If IsDBNull(sVal) Then Return ""
        If IsDate(sVal) Then Return Format(CDate(sVal), FormatString)
        Return ""
    End Function
    ''' <summary>
    ''' Left-pads single digits to two characters for time and date parts: 7 gives "07", 12 gives
    ''' "12".
    ''' </summary>
    Public Function padZero(ByVal val As Short) As String
        If val < 10 Then
            Return "0" & val.ToString
        Else
            Return val.ToString
        End If
    End Function
    ''' <summary>
    ''' OverrideBlank turns Nothing into "". Only CRLF pairs become &lt;br&gt;; a lone LF or CR is
    ''' left in place.
    ''' </summary>
    Public Function ToHTML(ByVal val As Object) As String
        Return Replace(OverrideBlank(val), vbCrLf, "<br>")
    End Function
    ''' <summary>
    ''' Produces a single query-string pair named QS whose value is the whole query string encrypted
    ''' with the default Hex output; BuildLink uses it for every link with parameters.
    ''' </summary>
    Public Function EncryptQS(ByVal sQueryString As String) As String
        Return "QS=" & Encrypt(sQueryString)
    End Function
    ' Need 32 character unique key to lock and unlock data
    Dim ENCRYPT2_KEY() As Byte = New Byte(31) {} ' placeholder: supply the real 32-byte key
    Dim ENCRYPT2_IV() As Byte = New Byte(15) {} ' placeholder: supply the real 16-byte IV
    ''' <summary>
    ''' Two schemes. useNewMethod sends the text through Encryptor2 with the class's 32-byte key and
    ''' 16-byte IV and returns Base64. Otherwise Encryptor is used with a fixed passphrase and the
    ''' Hex flag. Decrypt makes the same choice, so a value must be decrypted with the same
    ''' useNewMethod and Hex values it was encrypted with.
    ''' </summary>
    Public Function Encrypt(ByVal sVal As String, Optional ByVal Hex As Boolean = True, Optional ByVal useNewMethod As Boolean = False) As String
        If useNewMethod Then
            Return Convert.ToBase64String(Encryptor2.EncryptStringToBytes(sVal, ENCRYPT2_KEY, ENCRYPT2_IV))
        Else
            Dim e As New Encryptor
            Return e.Encrypt(sVal, "ENCRYPTION_PASSWORD", Hex)
        End If
    End Function
    ''' <summary>
    ''' Mirror of Encrypt. With useNewMethod the input must be Base64, or Convert.FromBase64String
    ''' throws FormatException before any decryption happens.
    ''' </summary>
    Public Function Decrypt(ByVal sVal As String, Optional ByVal Hex As Boolean = True, Optional ByVal useNewMethod As Boolean = False) As String
        If useNewMethod Then
            Return Encryptor2.DecryptStringFromBytes(Convert.FromBase64String(sVal), ENCRYPT2_KEY, ENCRYPT2_IV)
        Else
            Dim e As New Encryptor
            Return e.Decrypt(sVal, "ENCRYPTION_PASSWORD", Hex)
        End If
    End Function
#Region "Support"
    ''' <summary>
    ''' With a non-empty sQS, the link becomes page?QS=&lt;encrypted query&gt;, so
    ''' BuildLink("edit.aspx", "id=5") gives "edit.aspx?QS=" plus Encrypt("id=5"). Len(Nothing) is
    ''' 0, so a Nothing query string yields the bare page name. AddCheckDirty wraps the link in a
    ''' javascript:checkDirty('...') call for use as an href.
    ''' </summary>
    Public Function BuildLink(ByVal sPageName As String, ByVal sQS As String, Optional ByVal AddCheckDirty As Boolean = False) As String
        Dim link As String = sPageName
        If Len(sQS) > 0 Then link = sPageName & "?" & EncryptQS(sQS)
        If AddCheckDirty Then Return "javascript:checkDirty('" & link & "');"
        Return link
    End Function
    ''' <summary>
    ''' Appends without any check, so the same message added twice appears twice in ErrorGetHTML.
    ''' </summary>
    Public Sub ErrorAdd(ByVal sError As String)
        arrErrors.Add(sError)
    End Sub
    ''' <summary>
    ''' Declared without a type, so the count comes back as Object; callers compare it with 0 to see
    ''' whether any validation failed since the last ErrorClearAll.
    ''' </summary>
    Public ReadOnly Property ErrorCount
        Get
            Return arrErrors.Count
        End Get
    End Property
    ''' <summary>
    ''' Must be called before a new round of validation; otherwise messages from earlier calls on
    ''' this instance are still counted and rendered.
    ''' </summary>
    Public Function ErrorClearAll()
        arrErrors.Clear()
    End Function
    ''' <summary>
    ''' Joins every stored message, each followed by &lt;br&gt;, or by CRLF when bNormalString is
    ''' set. Errors "A" and "B" give "A&lt;br&gt;B&lt;br&gt;". With no errors, sList is never
    ''' assigned and the result is Nothing rather than "".
    ''' </summary>
    Public Function ErrorGetHTML(Optional ByVal bNormalString As Boolean = False) As String
        Dim sError As String, sList As String
        For Each sError In arrErrors
            If bNormalString Then
                sList &= sError & vbCrLf
            Else
                sList &= sError & "<br>"
            End If
        Next
        Return sList
    End Function

    ''' <summary>
    ''' Sends a topic and a payload to the site's rtn.aspx page with one GET request. The payload is
    ''' wrapped as outData("data") and serialized to JSON. The string
    ''' "topic=...&amp;io=&lt;json&gt;" is encrypted into QS, and an auth token for the fixed user
    ''' key -318 and the given company goes in "a". Every failure is swallowed, so the caller never
    ''' learns whether the notification arrived.
    ''' </summary>
    Public Sub realTimeNotification(ByVal publicSiteAddress As String, ByVal siteID As String,
                                    ByVal companyKey As Long, ByVal topic As String,
                                    Optional ByVal data As ASObject = Nothing,
                                    Optional ByVal userKeyToNotify As Long = 0)
        'don't fire anythigng for the test harness.  It will slow it down and the people aren't actually logged on to see the event.
        If isTestHarness Then
            Return
        End If
        ' OverrideBlank turns a Nothing topic into "", so both Nothing and empty topics return
        ' before anything is built or sent.
        If OverrideBlank(topic).Length = 0 Then
            Return
        End If
        If data Is Nothing Then
            data = New ASObject
        End If
        Dim outData As New ASObject
        ' The target user is written into the payload only for a positive key; the default 0
        ' leaves "userKey" unset.
        If userKeyToNotify > 0 Then
            data("userKey") = userKeyToNotify
        End If
        ' The payload's loggedUserKey uses the same fixed value -318 that getEncryptedAuthToken
        ' receives below.
        data("loggedUserKey") = -318
        outData("data") = data
        Dim j As New WJsonSerializer
        Try
            Dim addy As String
            ' siteID must equal "localhost" exactly to use services/rtn.aspx at the site root. Any
            ' other value inserts "platinum/", so "root" becomes
            ' "root/platinum/services/rtn.aspx". callServer instead checks whether the address
            ' merely contains "localhost".
            If siteID = "localhost" Then
                addy = u.EndsWith(publicSiteAddress, "/") & "services/rtn.aspx"
            Else
                addy = u.EndsWith(publicSiteAddress, "/") & "platinum/services/rtn.aspx"
            End If

            ' The date format passed to the serializer quotes its separators, so dates in the JSON
            ' come out as 2024-03-07T09:05:00 whatever the current culture. The topic and JSON are
            ' joined before encryption, so both travel inside the single QS value.
            Dim url As String = addy &
            "?QS=" & u.Encrypt("topic=" & topic & "&io=" & u.OverrideBlank(j.SerializeASObject(outData, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")), True) &
                "&a=" & u.getEncryptedAuthToken(-318, companyKey)
            ' The same GET is repeated once if the first attempt throws. A second failure falls to
            ' the outer Catch, which silently returns.
            Try
                HTTPService.Send(url, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True)
            Catch ex As System.Exception
                HTTPService.Send(url, "", HTTPService.HTTPMethod.HTTP_GET, "", "", False, "", "", False, True, True, True)
            End Try

        Catch ex As Exception
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Period selector for DateRange. The values 1 to 9 are what callers pass or store.
    ''' </summary>
    Public Enum Range As Integer
        ThisYear = 1
        ThisMonth = 2
        ThisWeek = 3
        Today = 4
        LastYear = 5
        LastMonth = 6
        LastWeek = 7
        YearToDate = 8
        MonthToDate = 9
    End Enum
    ''' <summary>
    ''' Fills StartDate and EndDate for the chosen period. The year, month and last-year ranges end
    ''' on their last day, but the two week ranges end seven days after their Sunday start, which is
    ''' the following Sunday. Today and the to-date ranges end today at midnight. An unlisted value
    ''' leaves both ByRef arguments as the caller passed them.
    ''' </summary>
    Public Sub DateRange(ByVal Range As Range, ByRef StartDate As Date, ByRef EndDate As Date)
        Select Case Range
            Case Range.ThisYear
                ' The month-first strings built here are converted to Date under the current
                ' culture. AddYears(1) then AddDays(-1) gives 31 December of the same year.
                StartDate = "1/1/" & Now.Year.ToString
                EndDate = StartDate.AddYears(1)
                EndDate = EndDate.AddDays(-1)
            Case Range.ThisMonth
                ' AddMonths(1) then AddDays(-1) lands on the month's last day whatever its length:
                ' February 2024 gives 2/1 to 2/29.
                StartDate = Now.Month & "/1/" & Now.Year
                EndDate = StartDate.AddMonths(1)
                EndDate = EndDate.AddDays(-1)
            Case Range.ThisWeek
                ' Weekday with Sunday first returns 1 to 7, so subtracting it and adding 1 goes
                ' back to this week's Sunday. On Wednesday 13 March 2024, Weekday is 4, so the
                ' start is 13 - 4 + 1 = 10 March (a Sunday) and the end is 17 March.
                StartDate = Today.AddDays(-1 * Weekday(Today, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) + 1)
                EndDate = StartDate.AddDays(7)
            Case Range.Today
                StartDate = Today
                EndDate = Today
            Case Range.LastYear
                StartDate = "1/1/" & Now.Year - 1
                EndDate = StartDate.AddYears(1)
                EndDate = EndDate.AddDays(-1)
            Case Range.LastMonth
                ' January has no earlier month in the same year, so last month rolls back to
                ' December of the previous year.
                If Now.Month = 1 Then
                    StartDate = "12/1/" & Now.Year - 1
                Else
                    StartDate = Now.Month - 1 & "/1/" & Now.Year
                End If
                EndDate = StartDate.AddMonths(1)
                EndDate = EndDate.AddDays(-1)
            Case Range.LastWeek
                ' Goes back one more week than ThisWeek: on Wednesday 13 March 2024 the start is
                ' 13 - 4 - 6 = 3 March, the previous Sunday, and the end is 10 March.
                StartDate = Today.AddDays(-1 * Weekday(Today, Microsoft.VisualBasic.FirstDayOfWeek.Sunday) - 6)
                EndDate = StartDate.AddDays(7)
            Case Range.YearToDate
                StartDate = "1/1/" & Now.Year.ToString
                EndDate = Today
            Case Range.MonthToDate
                StartDate = Now.Month & "/1/" & Now.Year
                EndDate = Today
        End Select
    End Sub
    ''' <summary>
    ''' String form of DateRange. Both dates come out through ToShortDateString, so their layout
    ''' follows the current culture, e.g. "3/1/2024" under en-US.
    ''' </summary>
    Public Sub DateRange(ByVal Range As Range, ByRef sStartDate As String, ByRef sEndDate As String)
        Dim StartDate As Date, EndDate As Date
        DateRange(Range, StartDate, EndDate)
        sStartDate = StartDate.ToShortDateString
        sEndDate = EndDate.ToShortDateString
    End Sub
    ''' <summary>
    ''' Turns bytes into text. Without MultiLine, the bytes are decoded directly as UTF-8. With
    ''' MultiLine, a StreamReader splits the text into lines and each is re-joined with CRLF, so
    ''' LF-only input is normalised.
    ''' </summary>
    Public Function ByteString(ByVal Value() As Byte, Optional ByVal MultiLine As Boolean = False) As String
        If MultiLine Then
            Dim s As New MemoryStream(Value)
            Dim sw As New StreamReader(s)
            Dim sb As New StringBuilder
            Dim line As String = ""
            Do
                line = sw.ReadLine
                ' The append also runs for the final Nothing from ReadLine, so the result ends
                ' with one extra CRLF: bytes for "a", LF, "b" give "a", CRLF, "b", CRLF, CRLF.
                sb.Append(line & vbCrLf)
            Loop Until line Is Nothing
            sw.Close()
            Return sb.ToString
        Else
            Dim utf8 As New System.Text.UTF8Encoding()
            Return utf8.GetString(Value)
        End If
    End Function
    ''' <summary>
    ''' Reverse of the single-line ByteString. UTF8Encoding.GetBytes writes no byte-order mark, so
    ''' the output is exactly the encoded characters.
    ''' </summary>
    Public Function ByteString(ByVal Value As String) As Byte()
        Dim utf8 As New System.Text.UTF8Encoding()
        Return utf8.GetBytes(Value)
    End Function
    ''' <summary>
    ''' Builds a list of prefixed lines. When BaseString is empty, it becomes Prefix &amp; Line
    ''' &amp; LineEnd even if Line is empty. Later calls add LinePrefix &amp; Prefix &amp; Line
    ''' &amp; LineEnd only for non-empty lines. AppendText("", "Name: ", "Bob") gives "Name: Bob";
    ''' feeding that back with "Age: " and "30" gives "Name: Bob&lt;br&gt;Age: 30".
    ''' </summary>
    Public Function AppendText(ByVal BaseString As String, ByVal Prefix As String, ByVal Line As String, Optional ByVal LinePrefix As String = "<br>", Optional ByVal LineEnd As String = "")
        If Len(BaseString) > 0 Then
            If Len(Line) > 0 Then BaseString &= LinePrefix & Prefix & Line & LineEnd
        Else
            BaseString = Prefix & Line & LineEnd
        End If
        Return BaseString
    End Function
    ''' <summary>
    ''' Text that is not a valid GUID yields Nothing, which for a Guid is Guid.Empty (all zero
    ''' digits), not an exception.
    ''' </summary>
    Public Function cGUID(ByVal sGUID As String) As Guid
        Try
            Return New Guid(sGUID)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' GUIDs become the hyphenated 36-character form in upper case, so strings from either cGUID
    ''' overload compare equal to each other regardless of the input's case.
    ''' </summary>
    Public Function cGUID(ByVal gGUID As System.Guid) As String
        Return gGUID.ToString().ToUpper()
    End Function
    ''' <summary>
    ''' For any other object, Nothing gives "" and anything else gives its ToString in upper case;
    ''' DBNull's ToString is empty, so it also yields "".
    ''' </summary>
    Public Function cGUID(ByVal gGUID As Object) As String
        If gGUID Is Nothing Then
            Return ""
        End If
        Return gGUID.ToString().ToUpper()
    End Function
    ''' <summary>
    ''' NewGuid is shared, so g only serves as a way to reach it. The result is sPrefix followed by
    ''' a new lower-case hyphenated GUID.
    ''' </summary>
    Public Function UniqueName(Optional ByVal sPrefix As String = "")
        Dim g As New Guid
        Return sPrefix & g.NewGuid.ToString
    End Function
    ''' <summary>
    ''' Reports whether a file exists, optionally creating an empty one.
    ''' </summary>
    Public Function FileExists(ByVal sFilePath As String, Optional ByVal bCreate As Boolean = False) As Boolean
        Dim f As IO.FileInfo
        f = New IO.FileInfo(sFilePath)
        ' FileInfo.Exists keeps the state seen when f was created, so after creating the file the
        ' method returns True directly instead of reading f.Exists again. Closing the returned
        ' stream releases the file so others can open it.
        If Not f.Exists And bCreate Then f.Create().Close() : Return True
        Return f.Exists
    End Function
    ''' <summary>
    ''' True when the folder exists. With bCreate a missing folder is made, parents included; False
    ''' when that fails.
    ''' </summary>
    Public Function FolderExists(ByVal sPath As String, Optional ByVal bCreate As Boolean = False) As Boolean
        Try
            If Directory.Exists(sPath) Then Return True
            If bCreate Then Directory.CreateDirectory(sPath) : Return True
        Catch ex As Exception
            ' LogMessage writes only when AllLogging.txt exists in the application folder, so a
            ' failed create is usually silent and simply returns False.
            LogMessage("FolderExists: " & sPath & " " & ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' A missing folder, or a path FolderExists cannot check, counts as size 0 instead of throwing.
    ''' </summary>
    Public Function FolderSize(ByVal path As String) As Long
        If FolderExists(path, False) Then
            Dim di As New DirectoryInfo(path)
            Return FolderSize(di)
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Sums the byte lengths of every file in the folder and, recursively, in every subfolder: two
    ''' files of 100 and 50 bytes plus a subfolder holding 25 bytes give 175. A folder that cannot
    ''' be listed makes GetFiles or GetDirectories throw out of the whole call.
    ''' </summary>
    Public Function FolderSize(ByVal di As DirectoryInfo) As Long
        Dim size As Long = 0
        ' Add file sizes.
        Dim fi As FileInfo
        For Each fi In di.GetFiles
            size += fi.Length
        Next fi
        ' Add subdirectory sizes.
        Dim dirs As DirectoryInfo()
        dirs = di.GetDirectories()
        Dim dirInfo As DirectoryInfo
        For Each dirInfo In dirs
            size += FolderSize(dirInfo)
        Next dirInfo
        Return size
    End Function
    ''' <summary>
    ''' Makes sure sString ends with EndingString, default a backslash, adding it only once:
    ''' "C:\temp" becomes "C:\temp\", and "a/" with "/" stays "a/". Nothing yields "".
    ''' </summary>
    Public Function EndsWith(ByVal sString As String, Optional ByVal EndingString As String = "\") As String
        If IsNothing(sString) Then Return ""
        If sString.EndsWith(EndingString) Then Return sString
        Return sString & EndingString
    End Function
    ''' <summary>
    ''' Mid is 1-based while LastIndexOf is 0-based, so adding 2 starts just after the last
    ''' backslash. For "C:\a\b.txt" the slash is at index 4 and Mid from 6 gives "b.txt". Only
    ''' backslashes count; a path with no backslash is returned whole.
    ''' </summary>
    Public Function FileName(ByVal FullName As String) As String
        Dim lastSlash As Integer
        lastSlash = FullName.LastIndexOf("\")
        If lastSlash = -1 Then Return FullName
        Return Mid(FullName, lastSlash + 2)
    End Function
    ''' <summary>
    ''' Returns the extension without its dot. For "report.pdf" the dot is at index 6 and Mid from 8
    ''' gives "pdf". LastIndexOf is called late-bound on the Object, so the value must be a String
    ''' at run time. A name ending in a dot gives "".
    ''' </summary>
    Public Function FileExtension(ByVal FullName As Object) As String
        If FullName Is Nothing Then Return ""
        If IsDBNull(FullName) Then Return ""
        If Len(FullName) = 0 Then Return ""
        Dim lastSlash As Integer
        lastSlash = CInt(FullName.LastIndexOf("."))
        If lastSlash = -1 Then Return ""
        Return Mid(CStr(FullName), lastSlash + 2)
    End Function
    ''' <summary>
    ''' InStr returns a 1-based position or 0. The Or chain combines those integers bitwise, and
    ''' positive positions never combine to zero, so the If is true exactly when at least one listed
    ''' character occurs. Nothing or empty input returns False.
    ''' </summary>
    Public Function SpecialCharacters(ByVal sParam As String) As Boolean
        If InStr(1, sParam, "@") Or _
           InStr(1, sParam, "#") Or _
           InStr(1, sParam, "'") Or _
           InStr(1, sParam, "$") Or _
           InStr(1, sParam, "%") Or _
           InStr(1, sParam, "^") Or _
           InStr(1, sParam, "&") Or _
           InStr(1, sParam, "*") Or _
           InStr(1, sParam, "(") Or _
           InStr(1, sParam, ")") Or _
           InStr(1, sParam, "{") Or _
           InStr(1, sParam, "}") Or _
           InStr(1, sParam, "[") Or _
           InStr(1, sParam, "]") Or _
           InStr(1, sParam, ";") Or _
           InStr(1, sParam, "?") Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Doubles every single quote, so O'Brien becomes O''Brien. It then deletes each listed
    ''' punctuation character and the listed upper-case command phrases: "O'Brien (Jr)" gives
    ''' "O''Brien Jr". A Nothing argument throws on the Length check.
    ''' </summary>
    Public Function DBSafe(ByVal sParam As String) As String
        If sParam.Length > 0 Then
            sParam = Replace(sParam, "'", "''")
            sParam = Replace(sParam, "#", "")
            sParam = Replace(sParam, "$", "")
            sParam = Replace(sParam, "%", "")
            sParam = Replace(sParam, "^", "")
            sParam = Replace(sParam, "&", "")
            sParam = Replace(sParam, "*", "")
            sParam = Replace(sParam, "(", "")
            sParam = Replace(sParam, ")", "")
            sParam = Replace(sParam, "{", "")
            sParam = Replace(sParam, "}", "")
            sParam = Replace(sParam, "[", "")
            sParam = Replace(sParam, "]", "")
            sParam = Replace(sParam, ";", "")
            sParam = Replace(sParam, "?", "")
            sParam = Replace(sParam, "DROP TABLE", "")
            sParam = Replace(sParam, "DROP PROC", "")
            sParam = Replace(sParam, "DROP VIEW", "")
            sParam = Replace(sParam, " EXEC ", "")
        End If
        Return sParam
    End Function
    ''' <summary>
    ''' Maps Nothing and anything whose ToString is empty to DBNull for database parameters.
    ''' DBNull's own ToString is empty, so DBNull stays DBNull, while 0 and "0" are kept as values.
    ''' </summary>
    Public Function DBValue(ByVal oValue As Object) As Object
        If IsNothing(oValue) Then Return DBNull.Value
        If Len(oValue.ToString) = 0 Then Return DBNull.Value
        Return oValue
    End Function
    ''' <summary>
    ''' Also treats a value equal to AltNullVal as null, so DBValue(-1, -1) gives DBNull. The
    ''' comparison is late-bound, so a non-numeric string makes it throw InvalidCastException.
    ''' </summary>
    Public Function DBValue(ByVal oValue As Object, ByVal AltNullVal As Long) As Object
        If IsNothing(oValue) Then Return DBNull.Value
        If Len(oValue.ToString) = 0 Then Return DBNull.Value
        If oValue = AltNullVal Then Return DBNull.Value
        Return oValue
    End Function
    ''' <summary>
    ''' A Long argument selects this overload over the Object one. A Long is never Nothing and never
    ''' has empty text, so only the equality test can produce DBNull. logEmailToDB relies on this to
    ''' send a urlKey of 0 as null.
    ''' </summary>
    Public Function DBValue(ByVal oValue As Long, ByVal NullEquivalent As Long) As Object
        If IsNothing(oValue) Then Return DBNull.Value
        If Len(oValue.ToString) = 0 Then Return DBNull.Value
        If oValue = NullEquivalent Then Return DBNull.Value
        Return oValue
    End Function
    ''' <summary>
    ''' Stricter than DBValue: text that is only spaces also counts as no value, so "  " returns
    ''' False.
    ''' </summary>
    Public Function ValueExists(ByVal sValue As Object) As Boolean
        If IsNothing(sValue) Then Return False
        If System.DBNull.Value.Equals(sValue) Then Return False
        If Len(sValue.ToString.Trim) = 0 Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Adds sErrorText and returns False for Nothing, DBNull or empty text. A string of spaces
    ''' passes. A non-string value goes through CStr, and one that CStr cannot convert throws.
    ''' </summary>
    Public Function Required(ByVal sValue As Object, ByVal sErrorText As String) As Boolean
        If sValue Is Nothing Then
            ErrorAdd(sErrorText)
            Return False
        End If
        If IsDBNull(sValue) Then
            ErrorAdd(sErrorText)
            Return False
        End If
        If Len(CStr(sValue)) = 0 Then
            ErrorAdd(sErrorText)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Len(Nothing) is 0, so a Nothing value always passes. The message is added only when one is
    ''' given: ValidLength("abcdef", 5, "Too long") returns False and records "Too long".
    ''' </summary>
    Public Function ValidLength(ByVal sValue As String, ByVal Length As Long, Optional ByVal sErrorText As String = "") As Boolean
        If Len(sValue) > Length Then
            If sErrorText.Length > 0 Then ErrorAdd(sErrorText)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Kinds of check ValidateType can dispatch to.
    ''' </summary>
    Public Enum ValidTypes As Integer
        Email = 1
        Number = 2
        DateValue = 3
    End Enum
    ''' <summary>
    ''' Nothing records sErrorText directly, even when it is empty. Other values go to the matching
    ''' validator, and an unlisted ValidType passes.
    ''' </summary>
    Public Function ValidateType(ByVal ValidType As ValidTypes, ByVal sValue As Object, ByVal sErrorText As String) As Boolean
        If sValue Is Nothing Then
            ErrorAdd(sErrorText)
            Return False
        End If
        Select Case ValidType
            Case ValidTypes.Email
                Return ValidateEMail(CStr(sValue), sErrorText)
            Case ValidTypes.Number
                Return ValidateNumber(sValue, sErrorText)
            Case ValidTypes.DateValue
                ' ValidateDate rewrites its ByRef string with the normalised date, but here that
                ' lands in this method's own copy of sValue, so the caller's value stays as
                ' passed.
                Return ValidateDate(sValue, sErrorText)
        End Select
        Return True
    End Function
    Public Function ValidateEMail(ByVal Email As String, Optional ByVal sError As String = "") As Boolean
        If OverrideBlank(Email).Length < 5 Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        End If
        If Email.IndexOf(".") = -1 Or Email.IndexOf("@") = -1 Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        ElseIf Email.LastIndexOf(".") < Email.LastIndexOf("@") Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        Else
            Return True
        End If
    End Function
    Public Function ValidateMultipleEMail(ByVal Emails As String, Optional ByVal sError As String = "") As Boolean
        Emails = Replace(Emails, ",", ";")
        Dim e() As String = Emails.Split(";")
        Dim i As Short
        For i = 0 To e.Length - 1
            If Not ValidateEMail(Trim(e(i))) Then
                ErrorAdd(sError)
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Rejects Nothing, empty and non-date text. Accepted input is rewritten in place through the
    ''' ByRef parameter as its ToShortDateString form, so under en-US "2024-03-07" comes back as
    ''' "3/7/2024".
    ''' </summary>
    Public Function ValidateDate(ByRef oDate As String, Optional ByVal sError As String = "") As Boolean
        If oDate Is Nothing Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        End If
        If oDate.ToString.Length = 0 Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        End If
        If Not IsDate(oDate) Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        Else
            Dim dt As Date
            Try
                dt = CDate(oDate)
                ' The string bounds are converted to Date under the current culture. Only dates
                ' before the first bound or after the second fail, so both bounds themselves pass
                ' at midnight; a time later on the upper bound's day fails.
                If dt < "1/1/1760" Or dt > "6/5/2079" Then
                    If sError.Length > 0 Then ErrorAdd(sError)
                    Return False
                End If
            Catch ex As Exception
                If sError.Length > 0 Then ErrorAdd(sError)
                Return False
            End Try
            oDate = dt.ToShortDateString
            Return True
        End If
    End Function
    ''' <summary>
    ''' Nothing, empty and non-numeric input fail, recording sError when given.
    ''' </summary>
    Public Function ValidateNumber(ByVal oNumber As Object, Optional ByVal sError As String = "") As Boolean
        If oNumber Is Nothing Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        End If
        If oNumber.ToString.Length = 0 Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        End If
        ' IsNumeric can accept the text "NaN", because Double parsing knows that symbol, so it is
        ' rejected separately in any letter case.
        If Not IsNumeric(oNumber) Or oNumber.ToString.ToUpper = "NAN" Then
            If sError.Length > 0 Then ErrorAdd(sError)
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Looks up a setting: first in the web Application state, then in the appSettings section of
    ''' the config file. AppSettingsReader throws for a missing key, and every failure here becomes
    ''' "", so callers cannot tell a missing key from an empty value.
    ''' </summary>
    Public Function GetAppSetting(ByVal sKey As String) As String
        Try
            If System.Web.HttpContext.Current IsNot Nothing Then
                ' Only Nothing falls through to the config file. An Application entry holding ""
                ' is returned as "" and hides the config value.
                If System.Web.HttpContext.Current.Application(sKey) Is Nothing Then
                    Dim appSet As New AppSettingsReader
                    Try
                        Return CStr(appSet.GetValue(sKey, GetType(System.String)))
                    Catch ex As Exception
                        Return ""
                    End Try
                Else
                    Return CStr(System.Web.HttpContext.Current.Application(sKey))
                End If
            Else
                ' Outside a web request the setting comes from the application's own config file.
                Return CStr(New AppSettingsReader().GetValue(sKey, GetType(System.String)))
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Posted forms leave out unchecked boxes, so presence alone decides: any non-Nothing value,
    ''' even "off", gives 1.
    ''' </summary>
    Public Function CheckBoxDBVal(ByVal chkBox As Object) As Integer
        If IsNothing(chkBox) Then Return 0
        Return 1
    End Function
    Public Function CheckBoxBoolVal(ByVal chkBox As Object) As Boolean
        If IsNothing(chkBox) Then Return False
        Return True
    End Function
    ''' <summary>
    ''' True only for a numeric value other than zero: "2" gives True, while "0", DBNull and "yes"
    ''' give False.
    ''' </summary>
    Public Function DBBool(ByVal Val As Object) As Boolean
        If Val Is Nothing Then Return False
        If IsDBNull(Val) Then Return False
        If Not IsNumeric(Val) Then Return False
        If Val = 0 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Converts a value to a 0 or 1 style Short. VB's IsNumeric counts a Boolean as numeric, which
    ''' is why the Boolean test can come after it and turn True into 1. The string "True" is not
    ''' numeric and gives 0.
    ''' </summary>
    Public Function DBBoolValue(ByVal value As Object) As Short
        If IsNothing(value) Then Return 0
        If Len(value.ToString) = 0 Then Return 0
        If Not IsNumeric(value) Then Return 0
        If TypeOf (value) Is Boolean Then
            If value = True Then
                Return 1
            Else
                Return 0
            End If
        Else
            ' Numbers go through the Long overload of OverrideNull (CLng rounds, so "2.6" gives 3)
            ' and are then narrowed to Short; a value beyond the Short range such as 70000 throws
            ' OverflowException.
            Return OverrideNull(value, 0)
        End If
    End Function
    ''' <summary>
    ''' A Boolean override picks the Object overload of OverrideNull, which returns the value
    ''' unchanged. The value is then converted to Boolean, so Nothing and DBNull give 0, and True, 1
    ''' or "true" give 1. Text that is neither a number nor true/false throws.
    ''' </summary>
    Public Function BoolToDB(ByVal oValue As Object) As Short
        Dim b As Boolean = OverrideNull(oValue, False)
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Gives the attribute text "Checked" when the trimmed value equals CompareValue exactly, so "
    ''' 1 " with the default "1" matches. The comparison is case-sensitive, and Nothing returns "".
    ''' </summary>
    Public Function SetChecked(ByVal val As String, Optional ByVal CompareValue As String = "1") As String
        If val Is Nothing Then Return ""
        If val.Trim = CompareValue Then
            Return "Checked"
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' A missing list, a missing key or a Nothing entry all give "". Other entries go through CStr,
    ''' which throws for values it cannot convert.
    ''' </summary>
    Public Function ListValue(ByVal oList As System.Collections.Hashtable, ByVal sKey As String) As String
        If oList Is Nothing Then Return ""
        If oList(sKey) Is Nothing Then Return ""
        Return CStr(oList(sKey))
    End Function
    Public Function ListValue(ByVal oList As System.Collections.SortedList, ByVal sKey As String) As String
        If oList Is Nothing Then Return ""
        If oList(sKey) Is Nothing Then Return ""
        Return CStr(oList(sKey))
    End Function
    ''' <summary>
    ''' The OverrideNull family treats only Nothing and DBNull as missing; an empty string is kept.
    ''' The overload is chosen from the compile-time type of the second argument, e.g. 0 selects the
    ''' Long version, 0.0 the rounding Double version, and "" the String version. This one-argument
    ''' form yields "" for missing values and CStr for the rest.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object) As String
        If IsDBNull(oValue) Then
            Return ""
        ElseIf IsNothing(oValue) Then
            Return ""
        Else
            Return CStr(oValue)
        End If
    End Function
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As String) As String
        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return CStr(oValue)
        End If
    End Function
    ''' <summary>
    ''' Only real values are rounded. Math.Round rounds halves to the even digit, so 0.125 with the
    ''' default 2 places gives 0.12. The override is returned exactly as passed.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Double, Optional ByVal RoundTo As Short = 2) As Double
        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return Math.Round(CDbl(oValue), RoundTo)
        End If
    End Function
    ''' <summary>
    ''' CLng also rounds halves to even, so "2.5" gives 2 and "3.5" gives 4. Non-numeric text throws
    ''' InvalidCastException.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Long) As Long
        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return CLng(oValue)
        End If
    End Function
    ''' <summary>
    ''' Strings are converted by CDate under the current culture, so "3/7/2024" is 7 March only in a
    ''' month-first culture.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Date) As Date
        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return CDate(oValue)
        End If
    End Function
    ''' <summary>
    ''' No conversion at all: the value or the override comes back as the same object.
    ''' </summary>
    Public Function OverrideNull(ByVal oValue As Object, ByVal oOverride As Object) As Object
        If IsDBNull(oValue) Then
            Return oOverride
        ElseIf IsNothing(oValue) Then
            Return oOverride
        Else
            Return oValue
        End If
    End Function
    ''' <summary>
    ''' Unlike OverrideNull, an empty string is also replaced. DBNull's ToString is empty, so it is
    ''' replaced too. Text made of spaces is returned unchanged.
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object, ByVal sOverride As String) As String
        If IsNothing(sValue) Then
            Return sOverride
        Else
            If sValue.ToString.Length = 0 Then
                Return sOverride
            Else
                Return sValue.ToString
            End If
        End If
    End Function
    ''' <summary>
    ''' Non-numeric text records sErrMsg and returns 0, not the override: "abc" with override 5
    ''' gives 0, "" gives 5, and "7.6" gives 8 after CLng's rounding.
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object, ByVal sOverride As Long, Optional ByVal sErrMsg As String = "") As Long
        If IsNothing(sValue) Then
            Return sOverride
        Else
            If sValue.ToString.Length = 0 Then
                Return sOverride
            Else
                If Not IsNumeric(sValue) Then
                    If sErrMsg.Length > 0 Then ErrorAdd(sErrMsg)
                    Return 0
                Else
                    Return CLng(sValue)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Unlike the Long version, bad input (including "NaN") returns sOverride after recording
    ''' sErrMsg. Valid numbers are rounded half-to-even to RoundTo places.
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object, ByVal sOverride As Double, Optional ByVal sErrMsg As String = "", Optional ByVal RoundTo As Short = 2) As Double
        If IsNothing(sValue) Then
            Return sOverride
        Else
            If sValue.ToString.Length = 0 Then
                Return sOverride
            Else
                If Not IsNumeric(sValue) Or CStr(sValue).ToUpper = "NAN" Then
                    If sErrMsg.Length > 0 Then ErrorAdd(sErrMsg)
                    Return sOverride
                Else
                    Return Math.Round(CDbl(sValue), RoundTo)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Rounds half away from zero in practice by nudging the value 0.000000001 outward before the
    ''' half-to-even Math.Round. 2.675 is stored just below that value; the nudge lifts 267.4999...
    ''' past 267.5, giving 2.68 where Math.Round(2.675, 2) gives 2.67. Exact halves move as well:
    ''' 0.125 gives 0.13 and -0.125 gives -0.13.
    ''' </summary>
    Public Function Round(ByVal num As Double, ByVal roundTo As Short) As Double
        Dim r As Double = 0.000000001
        If num < 0 Then r = (-1 * r)
        Dim d As Double = ((num + r) * 10 ^ roundTo)
        d = Math.Round(d)
        Return (d / 10 ^ roundTo)
    End Function
    ''' <summary>
    ''' Text that is not a date records sErrMsg and returns the default Date (midnight of year 1),
    ''' not sOverride. A valid value goes back through an implicit conversion to Date.
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object, ByVal sOverride As Date, Optional ByVal sErrMsg As String = "") As Date
        If IsNothing(sValue) Then
            Return sOverride
        Else
            If sValue.ToString.Length = 0 Then
                Return sOverride
            Else
                If Not IsDate(sValue) Then
                    If sErrMsg.Length > 0 Then ErrorAdd(sErrMsg)
                    Return #12:00:00 AM#
                Else
                    Return sValue
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Only "true" or "false" in any letter case is accepted and converted. Any other text,
    ''' including "1" or "yes", records sErrMsg and returns False rather than the override.
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object, ByVal sOverride As Boolean, Optional ByVal sErrMsg As String = "") As Boolean
        If IsNothing(sValue) Then
            Return sOverride
        Else
            If sValue.ToString.Length = 0 Then
                Return sOverride
            Else
                If UCase(sValue.ToString) = "TRUE" Or UCase(sValue.ToString) = "FALSE" Then
                    Return sValue
                Else
                    If sErrMsg.Length > 0 Then ErrorAdd(sErrMsg)
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Shorthand used across the class for "Nothing, DBNull or empty becomes an empty string".
    ''' </summary>
    Public Function OverrideBlank(ByVal sValue As Object) As String
        Return OverrideBlank(sValue, "")
    End Function
    ''' <summary>
    ''' OverrideBlank typed by the caller: sOverride when sValue is Nothing, DBNull or blank, else
    ''' sValue converted to T. A value that does not convert adds sErrMsg and gives T's default.
    ''' </summary>
    Public Function OverrideBlank(Of T)(ByVal sValue As Object, ByVal sOverride As Object, Optional ByVal sErrMsg As String = "") As T
        If IsNothing(sValue) OrElse sValue.ToString.Length = 0 Then Return CompilerServices.Conversions.ChangeType(sOverride, GetType(T))
        Try
            ' Uses VB conversion rules, so "12" to Integer gives 12, "12.7" rounds to 13, and
            ' "abc" throws into the Catch.
            Return CompilerServices.Conversions.ChangeType(sValue, GetType(T))
        Catch ex As Exception
            If sErrMsg.Length > 0 Then ErrorAdd(sErrMsg)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' OverrideNull typed by the caller: oOverride when oValue is Nothing or DBNull, each converted to T.
    ''' </summary>
    Public Function OverrideNull(Of T)(ByVal oValue As Object, ByVal oOverride As Object) As T
        ' Only Nothing and DBNull are replaced; an empty string is converted as it is. Both value
        ' and override must convert to T, and a failed conversion throws, since this version has
        ' no Catch.
        If IsDBNull(oValue) OrElse IsNothing(oValue) Then oValue = oOverride
        Return CompilerServices.Conversions.ChangeType(oValue, GetType(T))
    End Function
    ''' <summary>
    ''' Chooses which date RollupDates keeps for each parent: Newest keeps the latest date found
    ''' below it, Oldest the earliest.
    ''' </summary>
    Public Enum DateDirection As Integer
        Newest = 1
        Oldest = 2
    End Enum
    ''' <summary>
    ''' FormatDate's iDateFormat: 1 is the culture's long date.
    ''' </summary>
    Public Enum dateStyles As Integer
        LongDate = 1
    End Enum
    ''' <summary>
    ''' Fills each parent row's sRollupFieldName with the newest or oldest date among its
    ''' descendants. The view needs a key column and a parent-key column, and top-level rows must
    ''' have parent key 0. The caller's Sort is restored afterwards, but a RowFilter is cleared once
    ''' any parent row is written and is not put back.
    ''' </summary>
    Public Sub RollupDates(ByRef oDataView As DataView, ByVal sKeyField As String, ByVal sParentKeyField As String, ByVal sRollupFieldName As String, ByVal Direction As DateDirection)
        If oDataView Is Nothing Then Exit Sub
        Dim s As String
        s = oDataView.Sort
        ' moDataView is the shared target that RollupDate writes into. It must stay sorted on the
        ' key column, because DataView.Find searches by the sort key.
        moDataView = oDataView
        moDataView.Sort = sKeyField
        ' The recursion reads from copies of the table, so the RowFilter it sets while walking the
        ' tree never narrows the view being written.
        RollupDate(0, oDataView.Table.Copy.DefaultView, sKeyField, sParentKeyField, sRollupFieldName, sRollupFieldName, Direction)
        oDataView.Sort = s
    End Sub
    ''' <summary>
    ''' Returns, as text, the chosen date among the rows under lCurrentParentKey, or "" when there
    ''' is none. A row without children contributes its own date. A row with children contributes
    ''' the result of its subtree, which is also written to that row in moDataView. For example,
    ''' parent 10 with children dated 3/1/2024 and 5/1/2024 under Newest returns "5/1/2024" and
    ''' stores it on row 10.
    ''' </summary>
    Private Function RollupDate(ByVal lCurrentParentKey As Long, ByVal oDataView As DataView, sKeyField As String, sParentKeyField As String, sRollupFieldName As String, sParentRollupFieldName As String, ByVal Direction As DateDirection) As String
        Dim o As DataRowView
        Dim ChildDV As DataView = oDataView.Table.Copy.DefaultView
        Dim vRtn As String = ""
        Dim vChildRtn As String = ""
        ' The filter is built by concatenation, so keys must be numeric for the expression to
        ' parse. A second copy, ChildDV, is filtered per row to test whether that row has children
        ' without disturbing this loop's view.
        oDataView.RowFilter = sParentKeyField & " = " & lCurrentParentKey
        Dim lRow As Long
        For Each o In oDataView
            ChildDV.RowFilter = sParentKeyField & " = " & o(sKeyField)
            If ChildDV.Count > 0 Then
                ' Each deeper level gets its own fresh copy, so the RowFilter set at the next
                ' level cannot change the rows this loop is still enumerating.
                vChildRtn = RollupDate(CLng(o(sKeyField)), oDataView.Table.Copy.DefaultView, sKeyField, sParentKeyField, sRollupFieldName, sParentRollupFieldName, Direction)
                ' Sort and filter are reset before each Find, since Find only works on the sort
                ' key and only sees rows the filter admits.
                moDataView.Sort = sKeyField
                moDataView.RowFilter = ""
                ' Find returns -1 when the key is absent, and the Long overload of OverrideNull
                ' passes it through, so rows missing from the target view are skipped.
                lRow = OverrideNull(moDataView.Find(o(sKeyField)), -1)
                ' DBValue stores an empty subtree result as DBNull rather than an empty string, so
                ' the date column can hold it.
                If lRow > -1 Then moDataView(lRow)(sParentRollupFieldName) = DBValue(vChildRtn)
                If Direction = DateDirection.Oldest Then
                    If Len(vChildRtn) > 0 Then
                        If Len(vRtn) > 0 Then
                            If CDate(vRtn) > CDate(vChildRtn) Then
                                vRtn = vChildRtn
                            End If
                        Else
                            vRtn = vChildRtn
                        End If
                    End If
                Else
                    If Len(vChildRtn) > 0 Then
                        If Len(vRtn) > 0 Then
                            If CDate(vRtn) < CDate(vChildRtn) Then
                                vRtn = vChildRtn
                            End If
                        Else
                            vRtn = vChildRtn
                        End If
                    End If
                End If
            Else
                ' Rows without children take part with their own date. Empty values are skipped,
                ' and the rest are compared as dates with CDate but kept as text.
                If Direction = DateDirection.Oldest Then
                    If Len(OverrideNull(o(sRollupFieldName))) > 0 Then
                        If Len(vRtn) > 0 Then
                            If CDate(vRtn) > CDate(OverrideNull(o(sRollupFieldName))) Then
                                vRtn = OverrideNull(o(sRollupFieldName))
                            End If
                        Else
                            vRtn = OverrideNull(o(sRollupFieldName))
                        End If
                    End If
                Else
                    If Len(OverrideNull(o(sRollupFieldName))) > 0 Then
                        If Len(vRtn) > 0 Then
                            If CDate(vRtn) < CDate(OverrideNull(o(sRollupFieldName))) Then
                                vRtn = OverrideNull(o(sRollupFieldName))
                            End If
                        Else
                            vRtn = OverrideNull(o(sRollupFieldName))
                        End If
                    End If
                End If
            End If
        Next
        Return vRtn
    End Function
    ''' <summary>
    ''' Like RollupDates, but sums numbers: each parent's sRollupFieldName is overwritten with its
    ''' subtree total.
    ''' </summary>
    Public Sub RollupValues(ByRef oDataView As DataView, ByVal sKeyField As String, ByVal sParentKeyField As String, ByVal sRollupFieldName As String)
        If oDataView Is Nothing Then Exit Sub
        Dim s As String
        s = oDataView.Sort
        moDataView = oDataView
        moDataView.Sort = sKeyField
        Rollup(0, oDataView.Table.Copy.DefaultView, sKeyField, sParentKeyField, sRollupFieldName, sRollupFieldName)
        oDataView.Sort = s
    End Sub
    ''' <summary>
    ''' This overload writes totals to a separate sParentRollupFieldName, leaving the parents' own
    ''' values in sRollupFieldName untouched. It clears the target's RowFilter first so Find can
    ''' reach every row.
    ''' </summary>
    Public Sub RollupValues(ByRef oDataView As DataView, ByVal sKeyField As String, ByVal sParentKeyField As String, ByVal sRollupFieldName As String, ByVal sParentRollupFieldName As String)
        If oDataView Is Nothing Then Exit Sub
        Dim s As String
        s = oDataView.Sort
        moDataView = oDataView
        moDataView.Sort = sKeyField
        moDataView.RowFilter = ""
        Rollup(0, oDataView.Table.Copy.DefaultView, sKeyField, sParentKeyField, sRollupFieldName, sParentRollupFieldName)
        oDataView.Sort = s
    End Sub
    ''' <summary>
    ''' Returns the sum of the leaf values under lCurrentParentKey. A parent's own value is not
    ''' added when it has children; the subtree total is used instead. Children worth 10.5 and 4.25
    ''' give their parent 14.75, and that 14.75 then counts toward the grandparent.
    ''' </summary>
    Private Function Rollup(ByVal lCurrentParentKey As Long, ByVal oDataView As DataView, sKeyField As String, sParentKeyField As String, sRollupFieldName As String, sParentRollupFieldName As String) As Double
        Dim o As DataRowView
        Dim ChildDV As DataView = oDataView.Table.Copy.DefaultView
        oDataView.RowFilter = sParentKeyField & " = " & lCurrentParentKey
        Dim vRtn As Double = 0
        Dim vChildRtn As Double
        Dim lRow As Long
        For Each o In oDataView
            ChildDV.RowFilter = sParentKeyField & " = " & o(sKeyField)
            If ChildDV.Count > 0 Then
                ' Each recursion level reads from a fresh copy of the table so its RowFilter
                ' cannot disturb the caller's loop; the subtree total comes back and is written
                ' before being added.
                vChildRtn = Rollup(CLng(o(sKeyField)), oDataView.Table.Copy.DefaultView, sKeyField, sParentKeyField, sRollupFieldName, sParentRollupFieldName)
                moDataView.Sort = sKeyField
                moDataView.RowFilter = ""
                lRow = OverrideNull(moDataView.Find(o(sKeyField)), -1)
                If lRow > -1 Then moDataView.Item(lRow).Item(sParentRollupFieldName) = vChildRtn
                vRtn += vChildRtn
            Else
                ' Leaf values pass through the Double overload of OverrideNull, so DBNull counts
                ' as 0 and each value is rounded half-to-even to 2 places before summing.
                vRtn += OverrideNull(o(sRollupFieldName), 0.0, 2)
            End If
        Next
        Return vRtn
    End Function
    ''' <summary>
    ''' Writes the whole underlying table, not just the rows and order the view shows, as XML
    ''' without a schema, replacing any existing file.
    ''' </summary>
    Public Sub SaveObject(ByVal oObject As DataView, ByVal sFileName As String)
        Dim oDataSet As New DataSet
        oDataSet.Tables.Add(oObject.Table.Copy)
        oDataSet.WriteXml(sFileName)
    End Sub
    ''' <summary>
    ''' Returns a percentage string. SafeDiv returns 0 when the divisor is zero or either value is
    ''' missing, so PercentageString(5, 0) gives "0 %". 1 and 3 give 33.33 after rounding to two
    ''' places, hence "33.33 %". A negative result is wrapped in parentheses with its minus sign
    ''' kept, followed by a space and EndString.
    ''' </summary>
    Public Function PercentageString(ByVal Value1 As Decimal, ByVal Value2 As Decimal, Optional ByVal DecimalPlaces As Short = 2, Optional ByVal EndString As String = " %") As Object
        Dim Pct As Decimal
        Pct = SafeDiv(Value1, Value2, 0R)
        Pct = Math.Round(Pct * 100, DecimalPlaces)
        If Value1 < 0 And Value2 < 0 Then Pct *= -1
        If Pct < 0 Then
            Return "(" & Pct.ToString & ") " & EndString

        End If
        Return Pct.ToString & EndString
    End Function
    ''' <summary>
    ''' Returns FailReturn, default 0, for Nothing, DBNull, non-numeric input or a zero divisor:
    ''' SafeDiv(6, 0, -1) gives -1. The division is late-bound, so numeric strings work and "6" /
    ''' "4" gives 1.5. The result is untyped.
    ''' </summary>
    Public Function SafeDiv(ByVal Val1 As Object, ByVal Val2 As Object, Optional ByVal FailReturn As Object = 0R)
        If Val1 Is Nothing Or Val2 Is Nothing Then Return FailReturn
        If IsDBNull(Val1) Or IsDBNull(Val2) Then Return FailReturn
        If Not IsNumeric(Val1) Or Not IsNumeric(Val2) Then Return FailReturn
        If Val2 = 0 Then Return FailReturn
        Return Val1 / Val2
    End Function
    ''' <summary>
    ''' With no view, a blank item is inserted at the top and the existing items are kept. With a
    ''' view, DataBind rebuilds Items from it, using the named text and value columns.
    ''' </summary>
    Public Sub DDCtlBuildList(ByRef ctl As DropDownList, ByVal dv As DataView, ByVal sTextField As String, ByVal sValueField As String)
        If IsNothing(dv) Then
            ctl.Items.Insert(0, New ListItem(""))
        Else
            ctl.DataSource = dv
            ctl.DataTextField = sTextField
            ctl.DataValueField = sValueField
            ctl.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' The prompt is inserted after DataBind because binding rebuilds Items and would discard an
    ''' item added earlier. A ListItem made from text alone reports that text as its value, so the
    ''' prompt's value equals its text.
    ''' </summary>
    Public Sub DDCtlBuildList(ByRef ctl As DropDownList, ByVal dv As DataView, ByVal sTextField As String, ByVal sValueField As String, ByVal sPromptText As String)
        If Not IsNothing(dv) Then
            ctl.DataSource = dv
            ctl.DataTextField = sTextField
            ctl.DataValueField = sValueField
            ctl.DataBind()
        End If
        ctl.Items.Insert(0, New ListItem(sPromptText))
    End Sub
    ''' <summary>
    ''' Same as the prompt overload, but the prompt carries its own value, e.g. "-- Select --" with
    ''' "".
    ''' </summary>
    Public Sub DDCtlBuildList(ByRef ctl As DropDownList, ByVal dv As DataView, ByVal sTextField As String, ByVal sValueField As String, ByVal sPromptText As String, ByVal sPromptValue As String)
        If Not IsNothing(dv) Then
            ctl.DataSource = dv
            ctl.DataTextField = sTextField
            ctl.DataValueField = sValueField
            ctl.DataBind()
        End If
        ctl.Items.Insert(0, New ListItem(sPromptText, sPromptValue))
    End Sub
    ''' <summary>
    ''' Index 0 puts the item first. DDCtlAddAtPosition accepts any index from 0 to the item count;
    ''' outside that range Insert throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub DDCtlAddToTop(ByRef ctl As DropDownList, ByVal sText As String, ByVal sValue As String)
        ctl.Items.Insert(0, New ListItem(sText, sValue))
    End Sub
    Public Sub DDCtlAddAtPosition(ByRef ctl As DropDownList, ByVal iPosition As Integer, ByVal sText As String, ByVal sValue As String)
        ctl.Items.Insert(iPosition, New ListItem(sText, sValue))
    End Sub
    ''' <summary>
    ''' Selects the first item whose value matches val's text. When none matches, nothing changes.
    ''' </summary>
    Public Sub DDCtlSetList(ByRef ctl As DropDownList, ByVal val As Object)
        Dim item As ListItem

        item = ctl.Items.FindByValue(val.ToString)
        If IsNothing(item) Then Exit Sub
        item.Selected = True
    End Sub
    ''' <summary>
    ''' When no item matches, the value is added at the top with sDisplayText instead of being
    ''' selected. A DropDownList with no selected item shows its first entry, so that is what
    ''' appears.
    ''' </summary>
    Public Sub DDCtlSetList(ByRef ctl As DropDownList, ByVal val As Object, ByVal sDisplayText As String)
        Dim item As ListItem

        item = ctl.Items.FindByValue(val.ToString)
        If IsNothing(item) Then
            ctl.Items.Insert(0, New ListItem(sDisplayText, CStr(val)))
            Exit Sub
        End If
        item.Selected = True
    End Sub

    ''' <summary>
    ''' Builds &lt;option&gt; markup from a delimited string, starting with a prompt option whose
    ''' value is empty. "Red|Blue" with "|" and prompt "Pick" gives the Pick option, then Red and
    ''' Blue, each using the item as both value and text. A Nothing prompt becomes "".
    ''' </summary>
    Public Function DDBuildDropDown(ByVal sList As String, ByVal sDelimiter As String, ByVal sPromptText As String) As String
        Dim sb As New StringBuilder
        If sPromptText Is Nothing Then
            sPromptText = ""
        End If
        If sList Is Nothing Or sDelimiter Is Nothing Then Return "<option value=''>" & sPromptText & "</option>"
        If sList.Length = 0 Then Return "<option value=''>" & sPromptText & "</option>"
        sb.Append("<option value=''>" & sPromptText & "</option>")
        ' Items are not trimmed, so "Red, Blue" split on "," gives a second option " Blue" with
        ' its leading space.
        Dim s As String() = sList.Split(sDelimiter)
        Dim i As Long
        For i = 0 To UBound(s)
            sb.Append("<option value='" & s(i) & "'>" & s(i) & "</option>")
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Same without a prompt. Nothing input returns one blank option, or Nothing when OptionIfEmpty
    ''' is False. An empty string always returns the blank option.
    ''' </summary>
    Public Function DDBuildDropDown(ByVal sList As String, ByVal sDelimiter As String, Optional ByVal OptionIfEmpty As Boolean = True) As String
        Dim sb As New StringBuilder
        If sList Is Nothing Or sDelimiter Is Nothing Then
            If OptionIfEmpty Then
                Return "<option value=''></option>"
            Else
                Return Nothing
            End If
        End If

        ' This check runs after the Nothing test, so it ignores OptionIfEmpty.
        If sList.Length = 0 Then Return "<option value=''></option>"
        Dim s As String() = sList.Split(sDelimiter)
        Dim i As Long
        For i = 0 To UBound(s)
            sb.Append("<option value='" & s(i) & "'>" & s(i) & "</option>")
        Next
        Return sb.ToString
    End Function
	''' <summary>
	''' Builds options from a view's value and display columns. If either column is missing, a
	''' single warning option is returned instead of any rows.
	''' </summary>
	Public Function DDBuildDropDown(ByVal dv As DataView, ByVal sDisplayText As String, ByVal sValueText As String, Optional ByVal OptionIfEmpty As Boolean = True) As String
		Dim sb As New StringBuilder
		Dim o As DataRowView
		If dv Is Nothing Then
            If OptionIfEmpty Then
                Return "<option value=''></option>"
            Else
                Return Nothing
            End If
        End If
		If Not dv.Table.Columns.Contains(sDisplayText) Then Return "<option value=''>********** Display Field Does Not Exist *******************</option>"
		If Not dv.Table.Columns.Contains(sValueText) Then Return "<option value=''>********** Display Field Does Not Exist *******************</option>"
        ' The test looks at the table's row count, not the view's. A view whose filter hides every
        ' row therefore skips the blank option and returns "".
        If dv.Table.Rows.Count = 0 Then
            If OptionIfEmpty Then
                Return "<option value=''></option>"
            End If
        End If
		For Each o In dv
			sb.Append("<option value='" & o(sValueText) & "'>" & o(sDisplayText) & "</option>")
		Next
		Return sb.ToString
	End Function
    ''' <summary>
    ''' The prompt comes first with an empty value. A Nothing view returns only the prompt.
    ''' </summary>
    Public Function DDBuildDropDown(ByVal dv As DataView, ByVal sDisplayText As String, ByVal sValueText As String, ByVal sPromptText As String) As String
        Dim sb As New StringBuilder
        Dim o As DataRowView
        sb.Append("<option value=''>" & sPromptText & "</option>")
        If dv Is Nothing Then
            Return sb.ToString
        End If
        For Each o In dv
            sb.Append("<option value='" & o(sValueText) & "'>" & o(sDisplayText) & "</option>")
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' As above, but the prompt carries sPromptValue instead of an empty value.
    ''' </summary>
    Public Function DDBuildDropDown(ByVal dv As DataView, ByVal sDisplayText As String, ByVal sValueText As String, ByVal sPromptText As String, ByVal sPromptValue As String) As String
        Dim sb As New StringBuilder
        Dim o As DataRowView
        sb.Append("<option value='" & sPromptValue & "'>" & sPromptText & "</option>")
        If dv Is Nothing Then
            Return sb.ToString
        End If
        For Each o In dv
            sb.Append("<option value='" & o(sValueText) & "'>" & o(sDisplayText) & "</option>")
        Next
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Marks one option in markup built by the DDBuild functions. The value is searched for with
    ''' its single quotes, so "1" matches value='1' but not value='10', and " Selected " goes right
    ''' after the closing quote. Only the first occurrence is marked. An unmatched value returns the
    ''' markup unchanged.
    ''' </summary>
    Public Function DDSetSelected(ByVal sDropDown As String, ByVal sValue As String) As String
        If sDropDown Is Nothing Then Return "<option value=''></option>"
        If sValue Is Nothing Then Return sDropDown
        sValue = "'" & sValue & "'"
        Dim p As Integer
        p = sDropDown.IndexOf(sValue)
        ' An option tag's value cannot start before "<option value=", so positions 0 and 1 are not
        ' accepted as matches.
        If p > 1 Then
            p = p + sValue.Length
            sDropDown = sDropDown.Insert(p, " Selected ")
        End If
        Return sDropDown
    End Function
    ''' <summary>
    ''' Prepends a prompt option with an empty value to existing markup in place.
    ''' </summary>
    Public Sub DDAddToTop(ByRef ctl As String, ByVal sText As String)
        ctl = "<option value=''>" & sText & "</option>" & ctl
    End Sub
    Public Sub DDAddToTop(ByRef ctl As String, ByVal sText As String, ByVal sValue As String)
        ctl = "<option value='" & sValue & "'>" & sText & "</option>" & ctl
    End Sub
    ''' <summary>
    ''' Returns option markup for the 51 entries of the 50 states plus DC, each keyed by its
    ''' two-letter code. AbbrevOnly shows the code as the text instead of the name. ShowCanada
    ''' appends the 13 provinces and territories afterwards, with the same text choice. No option is
    ''' preselected.
    ''' </summary>
    Public Function DDBuildStateDropDown(Optional ByVal AbbrevOnly As Boolean = False, Optional ByVal ShowCanada As Boolean = False) As String
        Dim sb As New StringBuilder
        If AbbrevOnly Then
            sb.Append("<option value='AL'>AL</option>")
            sb.Append("<option value='AK'>AK</option>")
            sb.Append("<option value='AR'>AR</option>")
            sb.Append("<option value='AZ'>AZ</option>")
            sb.Append("<option value='CA'>CA</option>")
            sb.Append("<option value='CO'>CO</option>")
            sb.Append("<option value='CT'>CT</option>")
            sb.Append("<option value='DC'>DC</option>")
            sb.Append("<option value='DE'>DE</option>")
            sb.Append("<option value='FL'>FL</option>")
            sb.Append("<option value='GA'>GA</option>")
            sb.Append("<option value='HI'>HI</option>")
            sb.Append("<option value='IA'>IA</option>")
            sb.Append("<option value='ID'>ID</option>")
            sb.Append("<option value='IL'>IL</option>")
            sb.Append("<option value='IN'>IN</option>")
            sb.Append("<option value='KS'>KS</option>")
            sb.Append("<option value='KY'>KY</option>")
            sb.Append("<option value='LA'>LA</option>")
            sb.Append("<option value='MA'>MA</option>")
            sb.Append("<option value='MD'>MD</option>")
            sb.Append("<option value='ME'>ME</option>")
            sb.Append("<option value='MI'>MI</option>")
            sb.Append("<option value='MN'>MN</option>")
            sb.Append("<option value='MO'>MO</option>")
            sb.Append("<option value='MS'>MS</option>")
            sb.Append("<option value='MT'>MT</option>")
            sb.Append("<option value='NC'>NC</option>")
            sb.Append("<option value='ND'>ND</option>")
            sb.Append("<option value='NE'>NE</option>")
            sb.Append("<option value='NH'>NH</option>")
            sb.Append("<option value='NJ'>NJ</option>")
            sb.Append("<option value='NM'>NM</option>")
            sb.Append("<option value='NV'>NV</option>")
            sb.Append("<option value='NY'>NY</option>")
            sb.Append("<option value='OH'>OH</option>")
            sb.Append("<option value='OK'>OK</option>")
            sb.Append("<option value='OR'>OR</option>")
            sb.Append("<option value='PA'>PA</option>")
            sb.Append("<option value='RI'>RI</option>")
            sb.Append("<option value='SC'>SC</option>")
            sb.Append("<option value='SD'>SD</option>")
            sb.Append("<option value='TN'>TN</option>")
            sb.Append("<option value='TX'>TX</option>")
            sb.Append("<option value='UT'>UT</option>")
            sb.Append("<option value='VA'>VA</option>")
            sb.Append("<option value='VT'>VT</option>")
            sb.Append("<option value='WA'>WA</option>")
            sb.Append("<option value='WI'>WI</option>")
            sb.Append("<option value='WV'>WV</option>")
            sb.Append("<option value='WY'>WY</option>")
        Else
            sb.Append("<option value='AL'>Alabama</option>")
            sb.Append("<option value='AK'>Alaska</option>")
            sb.Append("<option value='AR'>Arkansas</option>")
            sb.Append("<option value='AZ'>Arizona</option>")
            sb.Append("<option value='CA'>California</option>")
            sb.Append("<option value='CO'>Colorado</option>")
            sb.Append("<option value='CT'>Connecticut</option>")
            sb.Append("<option value='DC'>District of Columbia</option>")
            sb.Append("<option value='DE'>Delaware</option>")
            sb.Append("<option value='FL'>Florida</option>")
            sb.Append("<option value='GA'>Georgia</option>")
            sb.Append("<option value='HI'>Hawaii</option>")
            sb.Append("<option value='IA'>Iowa</option>")
            sb.Append("<option value='ID'>Idaho</option>")
            sb.Append("<option value='IL'>Illinois</option>")
            sb.Append("<option value='IN'>Indiana</option>")
            sb.Append("<option value='KS'>Kansas</option>")
            sb.Append("<option value='KY'>Kentucky</option>")
            sb.Append("<option value='LA'>Louisiana</option>")
            sb.Append("<option value='MA'>Massachusetts</option>")
            sb.Append("<option value='MD'>Maryland</option>")
            sb.Append("<option value='ME'>Maine</option>")
            sb.Append("<option value='MI'>Michigan</option>")
            sb.Append("<option value='MN'>Minnesota</option>")
            sb.Append("<option value='MO'>Missouri</option>")
            sb.Append("<option value='MS'>Mississippi</option>")
            sb.Append("<option value='MT'>Montana</option>")
            sb.Append("<option value='NC'>North Carolina</option>")
            sb.Append("<option value='ND'>North Dakota</option>")
            sb.Append("<option value='NE'>Nebraska</option>")
            sb.Append("<option value='NH'>New Hampshire</option>")
            sb.Append("<option value='NJ'>New Jersey</option>")
            sb.Append("<option value='NM'>New Mexico</option>")
            sb.Append("<option value='NV'>Nevada</option>")
            sb.Append("<option value='NY'>New York</option>")
            sb.Append("<option value='OH'>Ohio</option>")
            sb.Append("<option value='OK'>Oklahoma</option>")
            sb.Append("<option value='OR'>Oregon</option>")
            sb.Append("<option value='PA'>Pennsylvania</option>")
            sb.Append("<option value='RI'>Rhode Island</option>")
            sb.Append("<option value='SC'>South Carolina</option>")
            sb.Append("<option value='SD'>South Dakota</option>")
            sb.Append("<option value='TN'>Tennessee</option>")
            sb.Append("<option value='TX'>Texas</option>")
            sb.Append("<option value='UT'>Utah</option>")
            sb.Append("<option value='VA'>Virgina</option>")
            sb.Append("<option value='VT'>Vermont</option>")
            sb.Append("<option value='WA'>Washington</option>")
            sb.Append("<option value='WI'>Wisconsin</option>")
            sb.Append("<option value='WV'>West Virgina</option>")
            sb.Append("<option value='WY'>Wyoming</option>")
        End If
        If ShowCanada Then
            If AbbrevOnly Then
                sb.Append("<option value='AB'>AB</option>")
                sb.Append("<option value='BC'>BC</option>")
                sb.Append("<option value='MB'>MB</option>")
                sb.Append("<option value='NB'>NB</option>")
                sb.Append("<option value='NF'>NF</option>")
                sb.Append("<option value='NS'>NS</option>")
                sb.Append("<option value='NT'>NT</option>")
                sb.Append("<option value='NU'>NU</option>")
                sb.Append("<option value='ON'>ON</option>")
                sb.Append("<option value='PE'>PE</option>")
                sb.Append("<option value='QC'>QC</option>")
                sb.Append("<option value='SK'>SK</option>")
                sb.Append("<option value='YT'>YT</option>")
            Else
                sb.Append("<option value='AB'>Alberta</option>")
                sb.Append("<option value='BC'>British Columbia</option>")
                sb.Append("<option value='MB'>Manitoba</option>")
                sb.Append("<option value='NB'>New Brunswick</option>")
                sb.Append("<option value='NF'>Newfoundland</option>")
                sb.Append("<option value='NS'>Nova Scotia</option>")
                sb.Append("<option value='NT'>Northwest Territories</option>")
                sb.Append("<option value='NU'>Nunavut</option>")
                sb.Append("<option value='ON'>Ontario</option>")
                sb.Append("<option value='PE'>Prince Edward Island</option>")
                sb.Append("<option value='QC'>Quebec</option>")
                sb.Append("<option value='SK'>Saskatchewan</option>")
                sb.Append("<option value='YT'>Yukon</option>")
            End If
        End If
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Adds an empty-valued Prompt option ahead of the same state list.
    ''' </summary>
    Public Function DDBuildStateDropDown(ByVal Prompt As String, Optional ByVal AbbrevOnly As Boolean = False, Optional ByVal ShowCanada As Boolean = False) As String
        Dim sb As New StringBuilder
        sb.Append("<option value=''>" & Prompt & "</option>")
        sb.Append(DDBuildStateDropDown(AbbrevOnly, ShowCanada))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Spells a number in words with cents as "NN/100", cheque style. "123.45" gives " One hundred
    ''' and twenty three and 45/100". Hyphen is fixed True and Prefix is empty, so every result
    ''' starts with one space. Non-numeric input returns Nothing, and zero returns " Zero".
    ''' </summary>
    Public Function NumberToWords(ByVal strNumber As String) As String
        Dim strTemp As String
        Dim strWholePart As String
        Dim strFraction As String
        Dim strWorker As String
        Dim iNumPlace As Long
        Dim iThousands As Long
        Dim strFractionWords As String
        Dim strChunk As String
        Dim bIsNegative As Boolean
        Dim Hyphen As Boolean = True

        Dim Decimal_Point As String = "."
        Dim Prefix As String = ""
        If Not IsNumeric(strNumber) Then
            Exit Function
        End If
        If Val(strNumber) = 0 Then
            strTemp = "Zero"
            If Hyphen Then strTemp = Prefix & " " & strTemp
            Return strTemp
        End If
        ' A negative sign is noted here and the first character is dropped. The final text is then
        ' prefixed with "- ", so "-5" ends as "- ", a space and "Five and 00/100".
        If Math.Sign(CDbl(strNumber)) = -1 Then
            bIsNegative = True
            strNumber = Mid(strNumber, 2)
        End If
        iNumPlace = InStr(strNumber, Decimal_Point)
        If iNumPlace > 0 Then
            If Hyphen Then
                strFraction = Mid(strNumber, iNumPlace + 1)
                If Not strFraction = "" Then
                    If Val(strFraction) > 0 Then
                        ' Cents keep two digits: "5" becomes "50", and digits beyond two move
                        ' behind a dot, so "234" becomes "23.4" and reads "23.4/100".
                        If Len(strFraction) > 2 Then
                            strFraction = Left(strFraction, 2) & "." & Mid(strFraction, 3)
                        ElseIf Len(strFraction) = 1 Then
                            strFraction = strFraction & "0"
                        End If
                        ' A number starting with the decimal point, such as ".5", has no whole
                        ' part, so the " and " joiner is left out and the result is " 50/100".
                        If iNumPlace > 1 Then
                            strFractionWords = " and " & strFraction & "/100 "
                        Else
                            strFractionWords = strFraction & "/100 "
                        End If
                    Else
                        strFractionWords = " and 00/100 "
                    End If
                End If
            Else
                strFraction = Mid(strNumber, iNumPlace + 1)
                If Not strFraction = "" Then
                    If Val(strFraction) > 0 Then
                        For iThousands = 1 To Len(strFraction)
                            strFractionWords = strFractionWords & " " & StripPart(Ones, CLng(Mid(strFraction, iThousands, 1)) - 1, 6)
                        Next
                        strFractionWords = Decimal_Point & strFractionWords
                    End If
                End If
            End If
            ' Whole numbers get " and 00/100 " below. A fraction of only zeros, as in "12.00",
            ' also reads "and 00/100".
            strWholePart = Left(strNumber, iNumPlace - 1)
        Else
            strFractionWords = " and 00/100 "
            strWholePart = strNumber
        End If

        ' Left-pads the whole part to a multiple of three digits so it can be cut into groups:
        ' "1234" becomes "001234".
        If Len(strWholePart) Mod 3 <> 0 Then
            iNumPlace = 3 - (Len(strWholePart) Mod 3)
            strWholePart = Left("000", iNumPlace) & strWholePart
        End If

        ' Three digits fit one group with no scale word, so they are spelled directly.
        If Len(strWholePart) = 3 Then
            strTemp = NumbersUpto999(CLng(strWholePart))
            strTemp &= strFractionWords
            strTemp = Trim(strTemp)
            If Len(strTemp) > 0 Then
                strTemp = UCase(Left(strTemp, 1)) & Mid(strTemp, 2)
            End If
            If Hyphen Then strTemp = Prefix & " " & strTemp
            If bIsNegative Then
                strTemp = "- " & strTemp
            End If
        Else
            ' Groups are taken from the right. iThousands starts at -1 so the lowest group gets no
            ' scale word from StripPart, then thousand, million and so on. "001234" yields "two
            ' hundred and thirty four", then "one thousand", joined as "One thousand two hundred
            ' and thirty four and 00/100".
            iThousands = -1
            While Len(strWholePart) > 0
                strWorker = Right(strWholePart, 3)
                If Len(strWholePart) > 3 Then
                    strWholePart = Left(strWholePart, Len(strWholePart) - 3)
                Else
                    strWorker = strWholePart
                    strWholePart = ""
                End If
                strChunk = NumbersUpto999(CLng(strWorker))
                If Len(strChunk) > 0 Then
                    ' An all-zero group spells as nothing and is skipped with its scale word, so
                    ' 1000000 reads "One million" rather than "one million zero thousand".
                    strTemp = Trim(strChunk & " " & StripPart(USThousands, iThousands, 12) & " " & strTemp)
                End If
                iThousands = iThousands + 1
            End While
            strTemp &= strFractionWords
            strTemp = Trim(strTemp)
            If Len(strTemp) > 0 Then
                strTemp = UCase(Left(strTemp, 1)) & Mid(strTemp, 2)
            End If
            If Hyphen Then strTemp = Prefix & " " & strTemp
            If bIsNegative Then
                strTemp = "- " & strTemp
            End If
        End If

        Return strTemp
    End Function
    ''' <summary>
    ''' Spells numbers up to 9,999,999 using lakh (100,000) and thousand groups: 250000 gives "two
    ''' lakh fifty thousand". Larger values return Nothing.
    ''' </summary>
    Private Function NumbersUptoCrore(ByVal mNumber As Long) As String
        Dim strTemp As String
        Dim strWorker As String
        Dim iLakh As Long
        If mNumber > 9999999 Then Exit Function

        If mNumber > 99999 And mNumber <= 9999999 Then
            iLakh = mNumber \ 100000 '-----------Fist 2 digits
            mNumber = mNumber Mod 100000
            strWorker = NumbersUpto99(iLakh) & " lakh "
        End If

        If mNumber > 999 And mNumber <= 99999 Then
            iLakh = mNumber \ 1000 '-------------- First 2 digits
            mNumber = mNumber Mod 1000 '----------3rd, 4th &5th digits
            strWorker = strWorker + NumbersUpto99(iLakh) & " thousand "
        End If

        strTemp = Trim(strWorker)
        strWorker = NumbersUpto999(mNumber)
        If Len(strWorker) > 0 Then
            strTemp = strTemp & " " & strWorker
        End If
        Return strTemp
    End Function
    ''' <summary>
    ''' Returns Nothing outside 1 to 999. The hundreds word comes from the Ones table, and "and"
    ''' joins it to any remainder, so 305 gives "three hundred and five" and 300 gives "three
    ''' hundred".
    ''' </summary>
    Private Function NumbersUpto999(ByVal NumLessThan1000 As Long) As String
        Dim strTemp As String
        Dim strWorker As String
        Dim iHundreds As Long

        If NumLessThan1000 <= 0 Or NumLessThan1000 > 999 Then Exit Function
        If NumLessThan1000 > 99 Then
            ' The tables are 0-based, so the digit minus one is the slot: 3 hundreds reads slot 2,
            ' "three".
            iHundreds = NumLessThan1000 \ 100 - 1
            NumLessThan1000 = NumLessThan1000 Mod 100
            strTemp = StripPart(Ones, iHundreds, 6) & " hundred"
        End If
        strWorker = Trim(NumbersUpto99(NumLessThan1000))
        If Len(strTemp) > 0 And Len(strWorker) > 0 Then
            strTemp = strTemp & " and " & strWorker
        Else
            strTemp = strTemp & strWorker
        End If
        strTemp = Trim(strTemp)
        Return strTemp
    End Function
    ''' <summary>
    ''' Returns Nothing outside 1 to 99. Eleven to nineteen come from Teens, ten from the tenth Ones
    ''' slot, and other numbers are a Tens word plus a Ones word: 47 gives "forty seven".
    ''' </summary>
    Private Function NumbersUpto99(ByVal NumLessThan99 As Long) As String
        Dim strTemp As String
        Dim strWorker As String
        Dim iTens As Long
        Dim iOnes As Long
        If NumLessThan99 <= 0 Or NumLessThan99 > 99 Then Exit Function

        If NumLessThan99 >= 11 And NumLessThan99 <= 19 Then
            iTens = NumLessThan99 - 11
            strTemp = StripPart(Teens, iTens, 10)
        Else
            If NumLessThan99 > 10 Then
                ' For 47, the tens digit 4 minus 1 reads Tens slot 3, "forty", and the remainder 7
                ' reads Ones slot 6, "seven".
                iTens = NumLessThan99 \ 10 - 1
                NumLessThan99 = NumLessThan99 Mod 10
                strTemp = StripPart(Tens, iTens, 8)
            End If
            If NumLessThan99 > 0 Then
                strWorker = StripPart(Ones, NumLessThan99 - 1, 6)
                If strTemp <> "" Then
                    strTemp = strTemp & " " & strWorker
                Else
                    strTemp = strWorker
                End If
            End If
            strTemp = Trim(strTemp)
        End If
        Return strTemp
    End Function
    ''' <summary>
    ''' Reads entry NumberToConvert from a table of fixed-width slots, each Offset characters long,
    ''' and trims the padding: StripPart(Teens, 2, 10) reads characters 21 to 30, "thirteen". -1
    ''' yields "", used for the unnamed lowest group.
    ''' </summary>
    Private Function StripPart(ByVal EntireString As String, ByVal NumberToConvert As Long, ByVal Offset As Long) As String
        If NumberToConvert = -1 Then
            Return ""
        End If
        Return Trim(Mid(EntireString, NumberToConvert * Offset + 1, Offset))
    End Function
    ''' <summary>
    ''' Each table pads its words to a fixed width (6, 10, 8 and 12 characters), matching the Offset
    ''' StripPart is given. A changed word must keep that width. The first Tens slot is blank
    ''' because ten and the teens come from other tables.
    ''' </summary>
    Const Ones As String = "one   two   three four  five  six   seven eight nine  ten   "
    Const Teens As String = "eleven    twelve    thirteen  fourteen  fifteen   sixteen   seventeen eighteen  nineteen  "
    Const Tens As String = "        twenty  thirty  forty   fifty   sixty   seventy eighty  ninety  "
    Const USThousands As String = "thousand    million     billion     trillion    quadrillion "
    ''' <summary>
    ''' Builds the column set of the Data table from a header line. Each field, trimmed and
    ''' upper-cased, becomes a String column, and a final LINEDATA column is added for the raw row
    ''' text. `"Name",Age` gives NAME, AGE and LINEDATA. A duplicate name records an error and stops
    ''' with the table partly built and no LINEDATA column.
    ''' </summary>
    Private Sub SetupTable(ByVal sLine As String, ByVal sDelimiter As String, Optional ByVal sStringQualifier As String = """")
        Data = New DataTable
        'Initialize Variables
        Dim sChar As Char, i As Long
        ' bInQuote means the parser is at the start of a field, waiting to see whether it opens
        ' with the qualifier. bNewField means the current field was opened by the qualifier.
        ' sLastChar lets a delimiter close a quoted field only when it directly follows the
        ' closing qualifier.
        Dim bNewField As Boolean, bInQuote As Boolean = True, sLastChar As Char, iCol As Integer, sValue As String
        For i = 0 To Len(sLine) - 1 ' Loop thru line and pick out the fields 
            sChar = sLine.Chars(i)

            ' Inside a quoted field, a delimiter not preceded by the qualifier is part of the
            ' value, as in "Smith, J"; an unquoted field ends at any delimiter.
            If sChar.ToString = sDelimiter Then ' If character is the Delimiter
                If bNewField Then 'always take value when inside quotes
                    If sLastChar = sStringQualifier Then 'the last value was the quote so now it is a separator
                        If Not Data.Columns.Contains(sValue) Then
                            Data.Columns.Add(Trim(sValue).ToUpper, System.Type.GetType("System.String"))
                        Else
                            ErrorAdd("There are duplicate columns specified")
                            Exit Sub
                        End If
                        bInQuote = True
                        bNewField = False
                        sValue = ""
                    Else 'the last value was not a separator but it should be treated as such it is within a string.  Add it to the value
                        sValue &= sChar
                        bInQuote = False
                    End If
                    If i = Len(sLine) - 1 And iCol <= Data.Columns.Count Then  'we are at the last character and we have added the last value yet
                        If Not Data.Columns.Contains(sValue) Then
                            Data.Columns.Add(Trim(sValue).ToUpper, System.Type.GetType("System.String"))
                        Else
                            ErrorAdd("There are duplicate columns specified")
                            Exit Sub
                        End If
                        bInQuote = True
                        bNewField = False
                        sValue = ""
                    End If
                Else
                    If Not Data.Columns.Contains(sValue) Then
                        Data.Columns.Add(Trim(sValue).ToUpper, System.Type.GetType("System.String"))
                    Else
                        ErrorAdd("There are duplicate columns specified")
                        Exit Sub
                    End If

                    bInQuote = True
                    bNewField = False
                    sValue = ""
                End If
            Else
                ' A qualifier at the start of a field opens a quoted field and is not kept; any
                ' other first character begins an unquoted value.
                If bInQuote Then 'we are expecting the start or end tag for this value
                    If CStr(sChar) = sStringQualifier Then 'if we encounter a string qualifier then it is the beginning of a string, mark that we are starting a new field and we are in quotes
                        bNewField = True
                    Else 'if we don't encounter a string qualifier this is a string without quotes, treat the current set of characters as the beginning of the string
                        bNewField = False
                        sValue &= sChar
                        If i = Len(sLine) - 1 Then
                            If Not Data.Columns.Contains(sValue) Then
                                Data.Columns.Add(Trim(sValue).ToUpper, System.Type.GetType("System.String"))
                            Else
                                ErrorAdd("There are duplicate columns specified")
                                Exit Sub
                            End If
                            bInQuote = True
                            bNewField = False
                            sValue = ""
                        End If
                    End If

                Else 'we are not expecting a start or end tag so just add the value either inside quotes or not.
                    If CStr(sChar) <> sStringQualifier Then sValue &= sChar
                    If i = Len(sLine) - 1 Then
                        If Not Data.Columns.Contains(sValue) Then
                            Data.Columns.Add(Trim(sValue).ToUpper, System.Type.GetType("System.String"))
                        Else
                            ErrorAdd("There are duplicate columns specified")
                            Exit Sub
                        End If
                        bInQuote = True
                        bNewField = False
                        sValue = ""
                    End If
                End If
                ' Any non-delimiter character means the field's start has passed, so qualifier
                ' detection stops until the next delimiter.
                bInQuote = False
            End If
            sLastChar = sChar ' Set Last character on loop so we know what the last character processed was.

        Next
        ' LINEDATA is always last, after every header column, so AddData can store the original
        ' line beside the parsed fields.
        Data.Columns.Add("LINEDATA", System.Type.GetType("System.String"))
    End Sub
    ''' <summary>
    ''' Reads data rows after the header into the Data table built by SetupTable, using the same
    ''' character rules. Physical lines are joined while IsOpenLine reports an unclosed quoted
    ''' field. If the file ends inside such a field, an error is recorded and reading stops, keeping
    ''' the rows already added.
    ''' </summary>
    Private Sub AddData(ByVal oText As IO.StreamReader, ByVal sDelimiter As String, Optional ByVal sStringQualifier As String = """")
        Dim sLine, sWorkingLine As String
        Const sBreak As String = vbCrLf
        sLine = oText.ReadLine
        While Not sLine Is Nothing
            ' A quoted field can span lines. Continuation lines are trimmed and joined with CRLF,
            ' so the value keeps its line breaks.
            While IsOpenLine(sLine, sDelimiter, sStringQualifier)
                sWorkingLine = oText.ReadLine
                If sWorkingLine Is Nothing Then
                    ErrorAdd("The file has an open field and can not be imported")
                    Exit Sub
                Else
                    ' Continuation lines are trimmed, so indentation inside a multi-line quoted
                    ' value is lost.
                    sLine &= sBreak & Trim(sWorkingLine)
                End If
            End While
            'Initialize Variables
            Dim sChar As Char, i As Long
            Dim bNewField As Boolean, bInQuote As Boolean = True, sLastChar As Char, iCol As Integer, sValue As String
            Dim oRow As DataRow
            Dim iMaxCol As Long
            ' Highest column index, used to stop filling a row once every column has a value.
            iMaxCol = Data.Columns.Count - 1
            While Not sLine Is Nothing
                oRow = Data.NewRow
                bInQuote = True
                iCol = 0
                sValue = ""
                ' The raw, possibly joined, line is kept with the parsed row.
                oRow("LINEDATA") = sLine

                For i = 0 To Len(sLine) - 1 ' Loop thru line and pick out the fields 
                    sChar = sLine.Chars(i)

                    If sChar.ToString = sDelimiter Then ' If character is the Delimiter
                        If bNewField Then 'always take value when inside quotes
                            ' `"Smith, J",42` puts "Smith, J" in column 0, because its inner comma
                            ' follows "h" rather than the qualifier, and "42" in column 1.
                            If CStr(sLastChar) = sStringQualifier Then 'the last value was the quote so now it is a separator
                                oRow(iCol) = Trim(sValue)
                                iCol += 1
                                bInQuote = True
                                bNewField = False
                                sValue = ""
                            Else 'the last value was not a separator but it should be treated as such it is within a string.  Add it to the value
                                sValue &= sChar
                                bInQuote = False
                            End If
                            If i = Len(sLine) - 1 And iCol <= Data.Columns.Count Then  'we are at the last character and we have added the last value yet
                                oRow(iCol) = Trim(sValue)
                                iCol += 1
                                bInQuote = True
                                bNewField = False
                                sValue = ""
                            End If
                        Else
                            oRow(iCol) = Trim(sValue)
                            iCol += 1
                            bInQuote = True
                            bNewField = False
                            sValue = ""
                        End If
                    Else
                        If bInQuote Then 'we are expecting the start or end tag for this value
                            If CStr(sChar) = sStringQualifier Then 'if we encounter a string qualifier then it is the beginning of a string, mark that we are starting a new field and we are in quotes
                                bNewField = True
                            Else 'if we don't encounter a string qualifier this is a string without quotes, treat the current set of characters as the beginning of the string
                                bNewField = False
                                sValue &= sChar
                                If i = Len(sLine) - 1 Then
                                    oRow(iCol) = Trim(sValue)
                                    iCol += 1
                                    bInQuote = True
                                    bNewField = False
                                    sValue = ""
                                End If
                            End If
                        Else 'we are not expecting a start or end tag so just add the value either inside quotes or not.
                            ' Inside a quoted field the qualifier characters are dropped from the
                            ' value; in an unquoted field they are kept.
                            If CStr(sChar) <> sStringQualifier Or Not bNewField Then sValue &= sChar
                            If i = Len(sLine) - 1 Then
                                oRow(iCol) = Trim(sValue)
                                iCol += 1
                                bInQuote = True
                                bNewField = False
                                sValue = ""
                            End If

                        End If
                        bInQuote = False
                    End If
                    sLastChar = sChar ' Set Last character on loop so we know what the last character processed was.
                    If iCol > iMaxCol Then
                        Exit For
                    End If
                Next
                ' The row is added even when the line had fewer fields than columns; the unfilled
                ' columns stay DBNull.
                Data.Rows.Add(oRow)
                sLine = oText.ReadLine
                If Not sLine Is Nothing Then
                    While IsOpenLine(sLine, sDelimiter, sStringQualifier)
                        sWorkingLine = oText.ReadLine
                        If sWorkingLine Is Nothing Then
                            ErrorAdd("The file has an open field and can not be imported")
                            Exit Sub
                        Else
                            sLine &= sBreak & Trim(sWorkingLine)
                        End If
                    End While
                End If
            End While
        End While
    End Sub
    ''' <summary>
    ''' Reports whether a line ends inside a quoted field, so AddData knows to join the next
    ''' physical line. A qualifier at the start of the line or right after a delimiter opens a
    ''' field. A delimiter right after a qualifier, or a qualifier as the last character, closes it.
    ''' `1,"two` is open; `1,"two"` and `"a",b` are not.
    ''' </summary>
    Public Function IsOpenLine(ByRef sLine As Object, ByVal sDelimiter As String, Optional ByVal sStringQualifier As String = """") As Boolean
        'Get first character
        'check and see if it is a qualifier, all others should be considered characters
        'get last character
        'check to see if it is a qualifier.
        'if it is a qualifier make sure since though that character has not been escaped.
        'if it isn't qualifier then there is a problem with the file, the file is messed up.

        Dim i, j As Integer
        Dim bInBraces As Boolean = False
        Dim sChar As String = ""
        Dim sLast As String = ""
        For i = 1 To Len(sLine)
            sChar = Mid(sLine, i, 1)
            If bInBraces Then
                ' A qualifier as the line's last character closes the field even without a
                ' following delimiter.
                If i = Len(sLine) And sChar = sStringQualifier Then 'at end of line, close braces even though it should have both ends.
                    bInBraces = False
                Else

                    If sChar = sDelimiter And sLast = sStringQualifier Then 'we are at the end of a field
                        bInBraces = False
                    End If
                End If
            Else
                ' A qualifier in the middle of a value does not open a field; only one at the line
                ' start or after a delimiter does.
                If i = 1 And sChar = sStringQualifier Then
                    bInBraces = True
                Else
                    If sChar = sStringQualifier And sLast = sDelimiter Then
                        bInBraces = True
                    End If
                End If
            End If
            sLast = sChar
        Next
        Return bInBraces
    End Function
#End Region
#Region "File IO"
    ''' <summary>
    ''' Creates or overwrites the file. StreamWriter's default encoding is UTF-8 without a
    ''' byte-order mark.
    ''' </summary>
    Public Sub WriteToFile(ByVal sPath As String, ByVal sText As String)
        Dim oWriter As New IO.StreamWriter(sPath)
        oWriter.Write(sText)
        oWriter.Close()
    End Sub
#End Region
    ''' <summary>
    ''' ClearLog replaces MessagesUtilities.txt in the application folder with ms alone. Otherwise
    ''' ms is appended as a line only when AllLogging.txt exists there or ForceWrite is set, so
    ''' creating that file switches logging on. Any I/O failure is swallowed, so logging never
    ''' interrupts the caller.
    ''' </summary>
    Public Sub LogMessage(ByVal ms As String, Optional ByVal ClearLog As Boolean = False, Optional ByVal ForceWrite As Boolean = False)
        Try
            If ClearLog Then
                WriteToFile(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesUtilities.txt", ms)
            Else
                ' FileExists is called without bCreate, so checking the switch never creates it.
                If FileExists(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "AllLogging.txt") Or ForceWrite Then
                    Dim w As IO.StreamWriter
                    w = New IO.StreamWriter(System.AppDomain.CurrentDomain.SetupInformation.ApplicationBase & "MessagesUtilities.txt", True)
                    w.WriteLine(ms)
                    w.Close()
                    w = Nothing
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Sends one email's details to the stored procedure sptEmailSendLogInsert through the
    ''' late-bound d argument. The Short and Integer optionals declared as Nothing default to 0. A
    ''' member that d does not have fails only at run time.
    ''' </summary>
    Public Sub logEmailToDB(ByVal emailID As String, ByVal companyKey As Long, ByVal userKey As Long,
                            ByVal emailFromAddress As String, ByVal emailToAddress As String,
                            ByVal subject As String, ByVal body As String, ByVal callingApplicationID As String, ByVal message As String,
                            ByVal d As Object, ByVal smtpServer As String, ByVal fileName As String, Optional ByVal EmailFlag As Short = Nothing, Optional ByVal SendEmail As Integer = 1, Optional ByVal SendNotification As Integer = Nothing, Optional ByVal urlKey As Long = 0)

        d.RemoveParameters()
        d.AddParameter("@EmailSendLogID", emailID)
        d.AddParameter("@CompanyKey", companyKey)
        d.AddParameter("@UserKey", userKey)
        d.AddParameter("@EmailFromAddress", emailFromAddress)
        d.AddParameter("@EmailToAddress", emailToAddress)
        d.AddParameter("@Subject", subject)
        d.AddParameter("@Body", body)
        d.AddParameter("@CallingApplicationID", callingApplicationID)
        d.AddParameter("@Message", message)
        d.AddParameter("@SMTPServer", smtpServer)
        d.AddParameter("@FileName", fileName)
        d.AddParameter("@EmailFlag", EmailFlag)
        d.AddParameter("@Emailed", SendEmail)
        d.AddParameter("@SysMessage", SendNotification)
        ' DBValue's Long overload sends a urlKey of 0, the default, as DBNull; every other
        ' argument is passed as given.
        d.AddParameter("@UrlKey", DBValue(urlKey, 0))

        d.ExecNonQuery("sptEmailSendLogInsert")

    End Sub
    ''' <summary>
    ''' Returns the decimal text of the 32-bit string hash of a new GUID, so the result can start
    ''' with "-", e.g. "-1234567".
    ''' </summary>
    Public Function logEmailGetUniqueID() As String
        Dim g As System.Guid
        g = Guid.NewGuid()
        Return g.ToString().GetHashCode().ToString()
    End Function

    ''' <summary>
    ''' Within this class, this method is what an unqualified Replace calls. Nothing and DBNull give
    ''' "". The replacement is String.Replace, which is case-sensitive and throws when SearchFor is
    ''' empty. The result goes through OverrideBlank.
    ''' </summary>
    Public Function Replace(ByVal Search As Object, ByVal SearchFor As String, ByVal ReplaceWith As String) As String
        If Search Is Nothing Then Return ""
        If IsDBNull(Search) Then Return ""
        Return OverrideBlank(Search.ToString.Replace(SearchFor, ReplaceWith))
    End Function

    ''' <summary>
    ''' Supplies the certificate callback that httpPostXML registers.
    ''' </summary>
    Dim certPolicy As New CertAllPolicy

    ''' <summary>
    ''' Each of the three random hex digits is used twice, so results have the form #RRGGBB with
    ''' doubled digits, e.g. 3, A and F give "#33AAFF": 4096 possible colours.
    ''' </summary>
    Public Function RandomWebColor() As String
        Dim colorString As String
        Dim c1, c2, c3 As String
        c1 = GenerateRandomWebChar()
        c2 = GenerateRandomWebChar()
        c3 = GenerateRandomWebChar()
        ' Doubling each digit means every channel takes one of 16 evenly spaced levels.
        colorString = "#" & c1 & c1 & c2 & c2 & c3 & c3 'this gives you a better chance at a nice color.
        Return colorString
    End Function
    ''' <summary>
    ''' Returns one random hex digit, 0 to 9 or A to F.
    ''' </summary>
    Private Function GenerateRandomWebChar() As String
        Dim colorChar As String
        Dim rdm As System.Random

        rdm = New System.Random()

        Dim i As Integer = rdm.Next(0, 16)

        ' Each call makes a new Random seeded from the clock; the 12 ms pause keeps the three
        ' calls in RandomWebColor from getting the same seed and the same digit.
        Threading.Thread.Sleep(12)
        Select Case i
            Case 0 To 9
                colorChar = Convert.ToString(i)
            Case 10
                colorChar = "A"
            Case 11
                colorChar = "B"
            Case 12
                colorChar = "C"
            Case 13
                colorChar = "D"
            Case 14
                colorChar = "E"
            Case 15
                colorChar = "F"
        End Select
        Return colorChar
    End Function

    ''' <summary>
    ''' Holds the certificate validation callback for outgoing HTTPS requests.
    ''' </summary>
    Public Class CertAllPolicy
        Public Function CheckValidationResult(ByVal sender As Object, _
                                              ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, _
                                              ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, _
                                              ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
            ' Returns True only when the framework reported no certificate policy errors.
            Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
        End Function
    End Class
#Region "Visual Studio Designer"
    ''' <summary>
    ''' Empty constructor; every field is set by its own initializer.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' Converts HTML to plain text, either through HtmlToText when useNewHTMLStripper is set
    ''' (trimResult is then ignored) or through the regex pipeline below.
    ''' </summary>
    Public Function StripHTML(ByVal source As String, Optional trimResult As Boolean = False, Optional useNewHTMLStripper As Boolean = False) As String
        Try
            If useNewHTMLStripper Then
                Dim stripper As New HtmlToText

                Return stripper.Convert(source)


            End If

            Dim result As String

            ' Remove HTML Development formatting
            ' Replace line breaks with space
            ' because browsers inserts space
            result = source.Replace(vbCr, " ")
            ' Replace line breaks with space
            ' because browsers inserts space
            result = result.Replace(vbLf, " ")
            ' Remove step-formatting
            result = result.Replace(vbTab, String.Empty)
            ' Remove repeating spaces because browsers ignore them
            result = System.Text.RegularExpressions.Regex.Replace(result, "( )+", " ")

            ' Remove the header (prepare first by clearing attributes)
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*head([^>])*>", "<head>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<( )*(/)( )*head( )*>)", "</head>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Line breaks were turned into spaces first, so the non-Singleline ".*" can reach
            ' across what were separate lines. The match is greedy, so everything from the first
            ' <head> to the last </head> is removed. The script and style removals below work the
            ' same way, and any text between two such blocks goes with them.
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<head>).*(</head>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' remove all scripts (prepare first by clearing attributes)
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*script([^>])*>", "<script>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Opening and closing tags are first rewritten to a bare form so the removal pattern
            ' matches them whatever attributes or spacing they had.
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<( )*(/)( )*script( )*>)", "</script>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<script>).*(</script>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' remove all styles (prepare first by clearing attributes)
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*style([^>])*>", "<style>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<( )*(/)( )*style( )*>)", "</style>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "(<style>).*(</style>)", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' insert tabs in spaces of <td> tags
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*td([^>])*>", Convert.ToString(vbTab), System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' insert line breaks in places of <BR> and <LI> tags
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*br( )*>", vbCr + vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' <br> and <li> each become a CRLF. Table cells became tabs just before, so cell text
            ' stays separated.
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*li( )*>", vbCr + vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' insert line paragraphs (double line breaks) in place
            ' if <P>, <div> and <tr> tags
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*div([^>])*>", vbCr + vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Each <div> and <tr> start becomes one CRLF.
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*tr([^>])*>", vbCr + vbLf, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Opening <p> tags are removed with no line break put in their place.
            result = System.Text.RegularExpressions.Regex.Replace(result, "<( )*p([^>])*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Remove remaining tags like <a>, links, images,
            ' comments etc - anything thats enclosed inside < >
            result = System.Text.RegularExpressions.Regex.Replace(result, "<[^>]*>", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' replace special characters:
            result = System.Text.RegularExpressions.Regex.Replace(result, " ", " ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            result = System.Text.RegularExpressions.Regex.Replace(result, "&bull;", " * ", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&lsaquo;", "<", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&rsaquo;", ">", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&trade;", "(tm)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&frasl;", "/", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&lt;", "<", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&gt;", ">", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&copy;", "(c)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            result = System.Text.RegularExpressions.Regex.Replace(result, "&reg;", "(r)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' &amp; is decoded last among the entities, so "&amp;lt;" becomes "&lt;", which the
            ' general removal below then deletes rather than turning into "<".
            result = System.Text.RegularExpressions.Regex.Replace(result, "&amp;", "&", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Remove all others. More can be added, see
            ' http://hotwired.lycos.com/webmonkey/reference/special_characters/
            result = System.Text.RegularExpressions.Regex.Replace(result, "&(.{2,6});", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            ' Trimming happens only here, so the HtmlToText path above ignores trimResult.
            If trimResult Then
                result = result.Trim()
            End If


            Return result
        Catch ex As SystemException
            ' A SystemException, such as the NullReferenceException from a Nothing source, is
            ' returned as the result text instead of being thrown.
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Only the IsDate test is applied: non-dates become DBNull, and a valid date string is
    ''' returned as a string, not converted.
    ''' </summary>
    Public Function DBDateValue(ByVal value As Object) As Object
        If Not IsDate(value) Then Return DBNull.Value
        Return value
    End Function
    ''' <summary>
    ''' Builds year/month/day with no zero padding and, with includeTime, a padded 24-hour time: 7
    ''' March 2024 at 9:05:03 gives "2024/3/7 09:05:03".
    ''' </summary>
    Public Function getSQLDate(ByVal inDate As Date, Optional ByVal includeTime As Boolean = False) As String
        Try

            Dim m As String
            Dim d As String
            Dim y As String
            Dim h As String
            Dim mi As String
            Dim s As String
            Dim dateString As String

            m = inDate.Month.ToString
            d = inDate.Day.ToString
            y = inDate.Year.ToString

            h = inDate.Hour.ToString
            mi = inDate.Minute.ToString
            s = inDate.Second.ToString

            dateString = y & "/" & m & "/" & d
            If includeTime Then
                While h.Length < 2
                    h = "0" & h
                End While
                While mi.Length < 2
                    mi = "0" & mi
                End While
                While s.Length < 2
                    s = "0" & s
                End While
                dateString = dateString & " " & h & ":" & mi & ":" & s
            End If

            Return dateString

        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Normalises rich-text HTML into a simpler tag set: paragraph tags are rebuilt, FONT and span
    ''' become font tags with face, size and colour, list wrappers are dropped, and em and strong
    ''' become i and b. Text containing "&lt;TEXTFORMAT" (case-sensitive) is returned untouched, and
    ''' an empty string gives "".
    ''' </summary>
    Public Function convertFromXHtml(Optional ByVal str As String = "") As String
        If str.Length > 0 Then
            If Not (str.IndexOf("<TEXTFORMAT") = -1) Then
                Return (str)
            Else
                ' CRLF pairs are replaced before lone CR and LF, so each Windows line break
                ' becomes one <br> rather than two.
                str = str.Replace(ControlChars.NewLine, "<br>")
                str = str.Replace(ControlChars.Cr, "<br>")
                str = str.Replace(ControlChars.Lf, "<br>")
                ' Each matched tag, attributes included, is passed to a helper that returns its
                ' replacement.
                If System.Text.RegularExpressions.Regex.IsMatch(str, "<\/?p[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    str = System.Text.RegularExpressions.Regex.Replace(str, "<\/?p[^>]*>", Function(m) replParaTagIn(m.Value), System.Text.RegularExpressions.RegexOptions.IgnoreCase) 'match with possible attributes
                End If
                If System.Text.RegularExpressions.Regex.IsMatch(str, "<\/?FONT[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    str = System.Text.RegularExpressions.Regex.Replace(str, "<\/?FONT[^>]*>", Function(m) replFontTagIn(m.Value), System.Text.RegularExpressions.RegexOptions.IgnoreCase) 'match with possible attributes
                End If
                If System.Text.RegularExpressions.Regex.IsMatch(str, "<\/?span[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                    str = System.Text.RegularExpressions.Regex.Replace(str, "<\/?span[^>]*>", Function(m) replSpan(m.Value), System.Text.RegularExpressions.RegexOptions.IgnoreCase) 'match with possible attributes
                End If
                ' List wrappers are removed while their items are kept.
                str = System.Text.RegularExpressions.Regex.Replace(str, "<\/?ol[^>]*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                str = System.Text.RegularExpressions.Regex.Replace(str, "<\/?ul[^>]*>", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                ' The optional slash is captured and reused, so "</em>" becomes "</i>" and "<em
                ' class='x'>" becomes "<i>".
                str = System.Text.RegularExpressions.Regex.Replace(str, "<(\/)?em[^>]*>", "<$1i>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                str = System.Text.RegularExpressions.Regex.Replace(str, "<(\/)?strong[^>]*>", "<$1b>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

                ' A single pass: four spaces become two, not one.
                str = str.Replace("  ", " ")
                str = str.Replace("&apos;", "'")

                Return str
            End If
        Else
            Return ""
        End If

    End Function
    ''' <summary>
    ''' Tests the lower-cased tag for an alignment word anywhere in it, then for a closing or
    ''' self-closing form. `&lt;P ALIGN="RIGHT"&gt;` gives "&lt;p align= 'right'&gt;", and any other
    ''' attributes are dropped.
    ''' </summary>
    Private Function replParaTagIn(ByVal match As String) As String
        match = match.ToLower()

        If Not (match.IndexOf("left") = -1) Then
            Return "<p align= 'left'>"

        ElseIf Not (match.IndexOf("right") = -1) Then
            Return "<p align= 'right'>"
        ElseIf Not (match.IndexOf("justify") = -1) Then
            Return "<p align= 'justify'>"
        ElseIf Not (match.IndexOf("</") = -1) Then
            Return "</p>"
        ElseIf Not (match.IndexOf("/>") = -1) Then
            Return "<p/>"
        Else
            Return "<p>"

        End If


    End Function
    ''' <summary>
    ''' A closing font tag stays as it is. An opening one is rebuilt from its style properties only,
    ''' with Arial, 10 or #000000 used when a property is present but empty.
    ''' </summary>
    Private Function replFontTagIn(ByVal match As String) As String
        Dim s As String
        s = match.ToLower()

        Dim backStr As String

        If s = "</font>" Then
            backStr = "</font>"
        Else
            backStr = "<font " + styleToAttribute("face", "font-family", match, s, "Arial") _
            + styleToAttribute("size", "font-size", match, s, "10") _
            + styleToAttribute("color", "color", match, s, "#000000") + ">"
        End If
        Return backStr

    End Function
    ''' <summary>
    ''' Returns attribute= 'value' taken from a CSS property in the tag's style, or "" when the
    ''' property is absent. The search runs on the lower-cased copy itag, but the value is cut from
    ''' the original tag so its case is kept. For `&lt;span style="color: Red"&gt;`, "color" gives
    ''' "color= 'Red'".
    ''' </summary>
    Private Function styleToAttribute(ByVal attribute As String, ByVal style As String, ByVal tag As String, ByVal itag As String, ByVal defaultValue As String) As String
        Dim indx As Integer
        Dim lenStr As Integer = 0
        indx = itag.IndexOf(style)
        lenStr = 0
        If Not (indx = -1) Then
            ' The value starts just after the colon following the property name.
            indx = itag.IndexOf(":", indx) + 1
            Dim x As Integer = itag.IndexOf(";", indx)

            ' With no semicolon after the value, it ends at the next quote or ">", which covers
            ' the last property in a style attribute.
            If x = -1 Then
                x = itag.IndexOfAny({""""c, "'"c, ">"c}, indx)

                lenStr = x - indx
            Else
                lenStr = x - indx
            End If
            Dim atr As String
            atr = Trim(tag.Substring(indx, lenStr))
            If atr.Length > 0 Then
                Return attribute & "= '" & atr & "'"
            Else

                Return attribute & "= '" & defaultValue & "'"
            End If


        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Turns span tags into font tags the same way as replFontTagIn; a closing &lt;/span&gt;
    ''' becomes &lt;/font&gt; so the pairs still match.
    ''' </summary>
    Private Function replSpan(ByVal match As String) As String
        Dim s As String
        s = match.ToLower()

        Dim backStr As String

        If s = "</span>" Then
            backStr = "</font>"
        Else
            backStr = "<font " + styleToAttribute("face", "font-family", match, s, "Arial") _
            + styleToAttribute("size", "font-size", match, s, "10") _
            + styleToAttribute("color", "color", match, s, "#000000") + ">"
        End If
        Return backStr

    End Function
    ''' <summary>
    ''' Copies every column of the row into an ASObject keyed by column name, with DBNull values
    ''' copied as they are. A Nothing row gives an empty ASObject.
    ''' </summary>
    Public Function getASObjectFromDataRow(ByVal row As DataRow) As ASObject
        Dim row2Return As New ASObject
        If Not row Is Nothing Then
            For Each col As DataColumn In row.Table.Columns
                row2Return(col.ColumnName) = row(col.ColumnName)
            Next
        End If

        Return row2Return
    End Function
    ''' <summary>
    ''' Same as the row overload but for a table's first row only; a Nothing or empty table gives an
    ''' empty ASObject.
    ''' </summary>
    Public Function getASObjectFromDataRow(ByVal tbl As DataTable) As ASObject
        Dim resp As New ASObject
        Dim row As DataRow
        If Not tbl Is Nothing Then
            If tbl.Rows.Count > 0 Then
                row = tbl.Rows(0)
                For Each col As DataColumn In row.Table.Columns
                    resp(col.ColumnName) = row(col.ColumnName)
                Next
            End If
        End If

        Return resp
    End Function
    ''' <summary>
    ''' One ASObject per row, in table order; a Nothing table gives an empty array.
    ''' </summary>
    Public Function getArrayFromDataTable(ByVal dt As DataTable) As Array
        Dim aList As ArrayList = New ArrayList
        If Not dt Is Nothing Then
            Dim row As DataRow

            For Each row In dt.Rows

                aList.Add(getASObjectFromDataRow(row))

            Next
        End If
        Return aList.ToArray()
    End Function
    ''' <summary>
    ''' Extracts a table from a server response and returns its rows as ASObjects, through
    ''' getDataTable and getArrayFromDataTable. Any missing piece yields an empty array.
    ''' </summary>
    Public Function getRows(ByVal response As ASObject, Optional ByVal tableName As String = "table") As Array
        Return getArrayFromDataTable(response, tableName)
    End Function
    Public Function getArrayFromDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As Array
        Return getArrayFromDataTable(getDataTable(response, tableName))
    End Function
    ''' <summary>
    ''' Looks for response("data")(tableName) through late binding. A missing "data" entry returns
    ''' Nothing, and a missing table or a value that is not a DataTable is caught and also gives
    ''' Nothing.
    ''' </summary>
    Public Function getDataTable(ByVal response As ASObject, Optional ByVal tableName As String = "table") As DataTable
        If Not response Is Nothing Then
            If response("data") IsNot Nothing Then
                Dim dt As DataTable
                Try
                    dt = response("data")(tableName)
                Catch ex As Exception
                    dt = Nothing
                End Try

                Return dt
            End If
        End If
        Return Nothing

    End Function
    ''' <summary>
    ''' Formats with the "n" pattern of the given LCID and Decimals places: 1234.5 with 1033 gives
    ''' "1,234.50", with 1031 (de-DE) "1.234,50". Nothing, DBNull and non-numeric values give "".
    ''' </summary>
    Public Function FormatNumber(ByVal Val As Object, ByVal Culture As Integer, Optional ByVal Decimals As Short = 2) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsNumeric(Val) Then Return ""
        ' A CultureInfo made with New is writable, which is what lets NumberDecimalDigits be
        ' changed here.
        ci = New CultureInfo(Culture)
        ci.NumberFormat.NumberDecimalDigits = Decimals
        Return CDbl(Val).ToString("n", ci)
    End Function
    ''' <summary>
    ''' The same as FormatNumber but with the currency pattern "c", so 1234.5 under 1033 gives
    ''' "$1,234.50".
    ''' </summary>
    Public Function FormatCurrency(ByVal Val As Object, ByVal Culture As Integer, Optional ByVal Decimals As Short = 2) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsNumeric(Val) Then Return ""
        ci = New CultureInfo(Culture)
        ci.NumberFormat.NumberDecimalDigits = Decimals
        Return CDbl(Val).ToString("c", ci)
    End Function
    ''' <summary>
    ''' Formats with the culture's short date pattern (iDateFormat 0) or long date pattern (1).
    ''' Culture -1 means the current culture. Nothing, DBNull and non-dates give "".
    ''' </summary>
    Public Function FormatDate(ByVal Val As Object, Optional ByVal Culture As Integer = -1, Optional ByVal iDateFormat As Integer = 0) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsDate(Val) Then Return ""
        If Culture = -1 Then
            Culture = CultureInfo.CurrentCulture.LCID
        End If
        ci = New CultureInfo(Culture)
        Dim tmp As Date = CDate(Val)
        Select Case iDateFormat
            Case 0 'short date
                Return Format(tmp, ci.DateTimeFormat.ShortDatePattern)
            Case 1 'long date
                Return Format(tmp, ci.DateTimeFormat.LongDatePattern)
            ' Any other iDateFormat falls out of the Select without a Return, so the function
            ' returns Nothing.
            Case Else
        End Select
    End Function
    ''' <summary>
    ''' Builds a month-and-day pattern by deleting every "y" from the culture's short date pattern
    ''' and trimming one leftover separator from either end. 1033's "M/d/yyyy" becomes "M/d", and
    ''' 1031's "dd.MM.yyyy" becomes "dd.MM".
    ''' </summary>
    Public Function FormatMonthDay(ByVal Val As Object, Optional ByVal iCultureIndex As Integer = -1) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsDate(Val) Then Return ""
        If iCultureIndex = -1 Then
            iCultureIndex = 1033
        End If
        Dim ci As CultureInfo = New CultureInfo(iCultureIndex)
        Dim sDateSep As String, sDatePattern As String
        sDatePattern = ci.DateTimeFormat.ShortDatePattern
        sDateSep = ci.DateTimeFormat.DateSeparator
        sDatePattern = Replace(sDatePattern, "y", "")
        If sDatePattern.StartsWith(sDateSep) Then sDatePattern = sDatePattern.Substring(1)
        If sDatePattern.EndsWith(sDateSep) Then sDatePattern = sDatePattern.Substring(0, sDatePattern.Length - 1)
        Return Format(Val, sDatePattern)
    End Function
    ''' <summary>
    ''' Short date and short time of the culture joined by a space, e.g. "3/7/2024 9:05 AM" under
    ''' 1033.
    ''' </summary>
    Public Function FormatDateTime(ByVal Val As Object, Optional ByVal Culture As Integer = -1) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsDate(Val) Then Return ""
        If Culture = -1 Then
            Culture = CultureInfo.CurrentCulture.LCID
        End If
        ci = New CultureInfo(Culture)
        Dim tmp As Date = CDate(Val)
        Return Format(tmp, ci.DateTimeFormat.ShortDatePattern) & " " & Format(tmp, ci.DateTimeFormat.ShortTimePattern)
    End Function
    ''' <summary>
    ''' Only the culture's short time pattern, e.g. "9:05 AM" under 1033.
    ''' </summary>
    Public Function FormatTime(ByVal Val As Object, Optional ByVal Culture As Integer = -1) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Not IsDate(Val) Then Return ""
        If Culture = -1 Then
            Culture = CultureInfo.CurrentCulture.LCID
        End If
        ci = New CultureInfo(Culture)
        Dim tmp As Date = CDate(Val)
        Return Format(tmp, ci.DateTimeFormat.ShortTimePattern)
    End Function
    ''' <summary>
    ''' Writes an iCalendar-style stamp with zero-padded fields: 7 March 2024 09:05 gives
    ''' "20240307T090500Z", or "2024-03-07T09:05:00Z" with "-" and ":" separators. Seconds are
    ''' always "00", and "Z" is appended without converting the time. 1 January 1900 is treated as
    ''' no date and gives "".
    ''' </summary>
    Public Function FormatICSDate(ByVal Value As Date, Optional ByVal IncludeTime As Boolean = True, Optional ByVal dateSep As String = "", Optional ByVal timeSep As String = "") As String
        Dim strOut As String = ""
        If Value <> #1/1/1900# Then
            strOut = Value.Year & dateSep
            If Value.Month < 10 Then
                strOut = strOut & "0" & CStr(Value.Month) & dateSep
            Else
                strOut = strOut & CStr(Value.Month) & dateSep
            End If
            If Value.Day < 10 Then
                strOut = strOut & "0" & CStr(Value.Day)
            Else
                strOut = strOut & CStr(Value.Day)
            End If
            If IncludeTime Then
                strOut = strOut & "T"
                If Value.Hour < 10 Then
                    strOut = strOut & "0" & CStr(Value.Hour) & timeSep
                Else
                    strOut = strOut & CStr(Value.Hour) & timeSep
                End If
                If Value.Minute < 10 Then
                    strOut = strOut & "0" & CStr(Value.Minute) & timeSep
                Else
                    strOut = strOut & CStr(Value.Minute) & timeSep
                End If
                strOut = strOut & "00Z" 'need to figure out what to do for seconds and timezone conversion
            End If
        End If
        Return strOut
    End Function
    ''' <summary>
    ''' Parses sValue in the given culture (default 1033) and returns it as a short date in the
    ''' current culture, with any time dropped. Under an en-US thread, "07/03/2024" parsed with 2057
    ''' (en-GB) returns "3/7/2024". Empty input gives "". A parse failure records sErrMsg and
    ''' returns the input unchanged.
    ''' </summary>
    Public Function ToSystemDate(ByVal sValue As String, ByVal sErrMsg As String, Optional ByVal CultureIndex As Integer = -1) As String
        If IsNothing(sValue) Then Return ""
        If IsDBNull(sValue) Then Return ""
        If Len(sValue) = 0 Then Return ""
        If CultureIndex = -1 Then
            CultureIndex = 1033
        End If
        ci = New CultureInfo(CultureIndex)
        Dim Val As Date
        Dim ns As System.Globalization.CultureInfo = New CultureInfo(1033)
        Try

            ' Assigning the short-date string to the Date variable converts it back under the
            ' current culture, so only the date part survives.
            Val = Date.Parse(sValue, ci).ToShortDateString
            Val = Convert.ToDateTime(Val, ns).ToShortDateString
            Return CStr(Val)
        Catch ex As Exception
            If Len(sErrMsg) > 0 Then
                ErrorAdd(sErrMsg)
            End If
            Return sValue
        End Try
    End Function
    ''' <summary>
    ''' Formats a date value with the chosen culture's short date pattern, default 1033. Values that
    ''' are not dates are returned as their own text, and empty ones give "".
    ''' </summary>
    Public Function ToLocalDate(ByVal Val As Object, Optional ByVal CultureIndex As Integer = -1) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Len(Val) = 0 Then Return ""
        If Not IsDate(Val) Then Return CStr(Val)
        If CultureIndex = -1 Then
            CultureIndex = 1033
        End If
        ci = New CultureInfo(CultureIndex)
        Dim tmpRtn As Date = Val
        Try
            Return Format(tmpRtn, ci.DateTimeFormat.ShortDatePattern)
        Catch ex As Exception
            Return CStr(Val)
        End Try
    End Function
    ''' <summary>
    ''' String version that adds the short time pattern after the date, e.g. "3/7/2024 9:05 AM"
    ''' under 1033.
    ''' </summary>
    Public Function ToLocalDateTime(ByVal Val As String, Optional ByVal CultureIndex As Integer = -1) As String
        If IsNothing(Val) Then Return ""
        If IsDBNull(Val) Then Return ""
        If Len(Val) = 0 Then Return ""
        If Not IsDate(Val) Then Return Val
        If CultureIndex = -1 Then
            CultureIndex = 1033
        End If
        ci = New CultureInfo(CultureIndex)
        Dim tmpRtn As Date = Val
        Try
            Return Format(tmpRtn, ci.DateTimeFormat.ShortDatePattern & " " & ci.DateTimeFormat.ShortTimePattern)
        Catch ex As Exception
            Return Val
        End Try
    End Function
    ''' <summary>
    ''' Converts through the Win32TimeZone stored in tzs under TimeZoneIndex. An index missing from
    ''' tzs returns dteTime unchanged.
    ''' </summary>
    Public Function ToUTCTime(ByVal dteTime As Date, ByVal TimeZoneIndex As Integer, ByVal tzs As Hashtable) As Date
        Dim tz As Win32TimeZone
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = tzs(TimeZoneIndex)
        Else
            Return dteTime
        End If
        Dim tTime As Date = tz.ToUniversalTime(dteTime, tz.IsDaylightSavingTime(dteTime))
        tz = Nothing
        Return tTime
    End Function
    ''' <summary>
    ''' Without an organizer zone, the time is converted through the zone stored under
    ''' TimeZoneIndex, or returned unchanged when the index is missing. With a different organizer
    ''' zone, the time is first converted in the organizer's zone, then shifted by the offset
    ''' difference between the two zones on daylightCheckDate, which defaults to dteTime.
    ''' </summary>
    Public Function ToLocalTime(ByVal dteTime As Date, ByVal TimeZoneIndex As Integer, ByVal tzs As Hashtable, Optional ByVal organizerTimeZoneIndex As Integer = -1, Optional ByVal daylightCheckDate As DateTime = #1/1/1900#) As Date
        Dim tz As Win32TimeZone
        If organizerTimeZoneIndex >= 0 And organizerTimeZoneIndex <> TimeZoneIndex Then
            If daylightCheckDate = #1/1/1900# Then
                daylightCheckDate = dteTime
            End If
            Dim delta As TimeSpan = getTimeZoneDelta(daylightCheckDate, organizerTimeZoneIndex, TimeZoneIndex, tzs)
            If delta.Ticks <> 0 Then
                ' The recursive call passes no organizer zone, so it takes the plain path and
                ' cannot recurse again. When the delta is zero, execution falls through to the
                ' plain conversion.
                Return ToLocalTime(dteTime, organizerTimeZoneIndex, tzs).Add(delta)
            End If
        End If
        If tzs.ContainsKey(TimeZoneIndex) Then
            tz = tzs(TimeZoneIndex)
        Else
            Return dteTime
        End If
        Dim tTime As DateTime = tz.ToLocalTime(dteTime)
        tz = Nothing
        Return tTime

    End Function
    ''' <summary>
    ''' Returns zone 2's UTC offset minus zone 1's on date dte, each using its daylight or standard
    ''' offset as that zone reports for dte. Offsets of -5:00 and -8:00 give -3:00. A zone missing
    ''' from tzs gives zero.
    ''' </summary>
    Public Function getTimeZoneDelta(ByVal dte As Date, ByVal timeZoneIndex1 As Integer, ByVal timeZoneIndex2 As Integer, ByVal tzs As Hashtable) As TimeSpan
        Dim tz1 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex1) Then
            tz1 = tzs(timeZoneIndex1)
        Else
            Return New TimeSpan(0)
        End If
        Dim tz2 As Win32TimeZone
        If tzs.ContainsKey(timeZoneIndex2) Then
            tz2 = tzs(timeZoneIndex2)
        Else
            Return New TimeSpan(0)
        End If
        Dim tZ1span As TimeSpan
        If tz1.IsDaylightSavingTime(dte) Then
            tZ1span = tz1.DaylightOffset
        Else
            tZ1span = tz1.StandardOffset
        End If
        Dim tZ2span As TimeSpan
        If tz2.IsDaylightSavingTime(dte) Then
            tZ2span = tz2.DaylightOffset
        Else
            tZ2span = tz2.StandardOffset
        End If
        Return tZ2span - tZ1span

    End Function
    ''' <summary>
    ''' Moves value by the change in UTC offset between originalEventStart and value in the original
    ''' zone. With -5 hours at the start and -4 at value, the result is one hour earlier, or one
    ''' hour later with toUTC. Only whole hours of the offsets are used. A start of Date.MinValue,
    ''' or equal offsets, returns value unchanged.
    ''' </summary>
    Public Function calOriginalDaylightOffset(ByVal value As DateTime, ByVal originalEventStart As DateTime, ByVal originalTimeZoneIndex As Integer, Optional ByVal toUTC As Boolean = False) As DateTime
        Dim daylightSpan As TimeSpan
        Dim originalDaylightSpan As TimeSpan
        If originalEventStart <> Date.MinValue Then
            Dim originalTimeZone As System.TimeZone = TimeZones.GetTimeZone(originalTimeZoneIndex)

            originalDaylightSpan = originalTimeZone.GetUtcOffset(originalEventStart)
            daylightSpan = originalTimeZone.GetUtcOffset(value)
            If originalDaylightSpan <> daylightSpan Then
                If toUTC Then
                    Return DateAdd(DateInterval.Hour, daylightSpan.Hours - originalDaylightSpan.Hours, value)
                Else
                    Return DateAdd(DateInterval.Hour, originalDaylightSpan.Hours - daylightSpan.Hours, value)

                End If
            End If
        End If
        Return value
    End Function
    ''' <summary>
    ''' Sets the text of the child that NodeName selects (an XPath relative to Node), creating the
    ''' child through XMLAppendChild when none matches. Returns the element either way.
    ''' </summary>
    Public Function XMLSetNodeValue(ByVal Doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByVal NodeName As String, ByVal Value As String, Optional ByVal CDATA As Boolean = False) As System.Xml.XmlElement
        Dim tNode As System.Xml.XmlNode
        tNode = Node.SelectSingleNode(NodeName)
        If IsNothing(tNode) Then
            tNode = XMLAppendChild(Doc, Node, NodeName, Value, CDATA)
        Else
            If CDATA Then
                Dim cd As System.Xml.XmlCDataSection
                cd = Doc.CreateCDataSection(Value)
                ' RemoveAll on an element removes its attributes as well as its children, so
                ' writing CDATA into an existing node also clears its attributes.
                tNode.RemoveAll()
                tNode.AppendChild(cd)
            Else
                tNode.InnerText = Value
            End If
        End If
        Return tNode
    End Function
    ''' <summary>
    ''' Like XMLSetNodeValue but Value is parsed as markup; text that is not well-formed XML makes
    ''' the InnerXml assignment throw XmlException.
    ''' </summary>
    Public Function XMLSetNodeXML(ByVal Doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByVal NodeName As String, ByVal Value As String) As System.Xml.XmlElement
        Dim tNode As System.Xml.XmlNode
        tNode = Node.SelectSingleNode(NodeName)
        If IsNothing(tNode) Then
            tNode = XMLAppendChildXML(Doc, Node, NodeName, Value)
        Else
            tNode.InnerXml = Value
        End If
        Return tNode
    End Function
    ''' <summary>
    ''' SetNamedItem replaces an existing attribute of the same name, so this both adds and updates.
    ''' </summary>
    Public Sub XMLSetAttrValue(ByVal Doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByVal Attribute As String, ByVal Value As String)
        Dim attrNode As System.Xml.XmlNode
        attrNode = Doc.CreateAttribute(Attribute)
        attrNode.Value = Value
        Node.Attributes.SetNamedItem(attrNode)
    End Sub
    ''' <summary>
    ''' Always adds a new child, even when one with the same name exists; XMLSetNodeValue updates
    ''' instead. InnerText escapes markup characters such as &lt; and &amp;.
    ''' </summary>
    Public Function XMLAppendChild(ByVal doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByVal ChildName As String, ByVal Value As String, Optional ByVal CDATA As Boolean = False) As System.Xml.XmlElement
        Dim ele As System.Xml.XmlElement
        ele = doc.CreateElement(ChildName)
        If CDATA Then
            Dim cd As System.Xml.XmlCDataSection
            cd = doc.CreateCDataSection(Value)
            ele.AppendChild(cd)
        Else
            ele.InnerText = Value
        End If
        Node.AppendChild(ele)
        Return ele
    End Function
    ''' <summary>
    ''' Three paths. With ForceNew (the default), a new element is always added with Value as its
    ''' inner XML. Without ForceNew, an existing child of that name receives Value appended as a
    ''' fragment. An empty ChildName appends the fragment directly to Node.
    ''' </summary>
    Public Function XMLAppendChildXML(ByVal doc As System.Xml.XmlDocument, ByVal Node As System.Xml.XmlNode, ByVal ChildName As String, ByVal Value As String, Optional ByVal ForceNew As Boolean = True) As System.Xml.XmlElement
        Dim ele As System.Xml.XmlElement, nde As System.Xml.XmlNode
        Dim df As System.Xml.XmlDocumentFragment
        If ChildName.Length > 0 Then
            If ForceNew Then
                ele = doc.CreateElement(ChildName)
                ele.InnerXml = Value
                Node.AppendChild(ele)
                Return ele
            Else
                nde = Node.SelectSingleNode(ChildName)
                If IsNothing(nde) Then
                    ele = doc.CreateElement(ChildName)
                    ele.InnerXml = Value
                    Node.AppendChild(ele)
                    Return ele
                Else
                    df = doc.CreateDocumentFragment()
                    df.InnerXml = Value
                    Return nde.AppendChild(df)
                End If
            End If
        Else
            df = doc.CreateDocumentFragment()
            df.InnerXml = Value
            Return Node.AppendChild(df)
        End If
    End Function
    ''' <summary>
    ''' Returns the selected child's text. The override, or "" when none is given, is returned when
    ''' the element is Nothing, when no child matches, or when the child's text is empty: for
    ''' &lt;a&gt;&lt;b/&gt;&lt;/a&gt;, "b" with override "x" gives "x".
    ''' </summary>
    Public Function XMLGetNodeValue(ByVal xNode As System.Xml.XmlElement, ByVal sNodeName As String, Optional ByVal [override] As Object = Nothing) As String
        Dim tNode As System.Xml.XmlNode
        If xNode Is Nothing Then
            If [override] Is Nothing Then
                Return ""
            Else
                Return CStr([override])
            End If
        End If
        tNode = xNode.SelectSingleNode(sNodeName)
        If tNode Is Nothing Then
            If [override] Is Nothing Then
                Return ""
            Else
                Return CStr([override])
            End If
        Else
            If tNode.InnerText <> "" Or [override] Is Nothing Then
                Return tNode.InnerText
            Else
                Return CStr([override])
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the named attribute's value, or "" when the element has no such attribute.
    ''' </summary>
    Public Function XMLGetAttrValue(ByVal xElement As System.Xml.XmlElement, ByVal AttributeValue As String) As String
        Dim AttrNode As System.Xml.XmlNode = xElement.Attributes.GetNamedItem(AttributeValue)

        If AttrNode Is Nothing Then
            Return ""
        Else
            Return AttrNode.Value
        End If
    End Function

    Public Function MS_HTTPPost(ByVal server As String, ByVal body As String, Optional ByVal page As String = "/services/utilities.aspx", Optional ByVal Port As Short = 80, Optional ByVal UseSSL As Boolean = False) As String
        Dim Proto As String
        Dim PortVal As String = ""
        If UseSSL Then
            Proto = "https://"
        Else
            Proto = "http://"
        End If
        If Port <> 80 Then
            PortVal = ":" & Port.ToString
        End If
        Return httpPostXML(Proto & server & PortVal & page, body, 180000, "POST", "application/x-www-form-urlencoded|application/xml")
    End Function

    ''' <summary>
    ''' Sends postData as UTF-8 to endPoint and returns the response body. A failure records an
    ''' error and returns "". The exception is a 410 Gone reply, whose message is returned as the
    ''' result. contentType goes into the request header exactly as given.
    ''' </summary>
    Public Function httpPostXML(ByVal endPoint As String, Optional ByVal postData As String = "",
                                Optional ByVal timeout As Long = 180000, Optional ByVal postType As String = "POST",
                                Optional ByVal contentType As String = "application/x-www-form-urlencoded|application/xml",
                                Optional ByVal headers As ASObject = Nothing) As String

        Dim nvc As New System.Collections.Specialized.NameValueCollection
        Dim utf8 As New System.Text.UTF8Encoding()
        Try
            ' Both the certificate callback and the protocol set are process-wide, so they also
            ' apply to later requests made elsewhere in the application.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf certPolicy.CheckValidationResult)
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
            Dim httpWebRequest = DirectCast(WebRequest.Create(endPoint), HttpWebRequest)
            Dim PostBuffer As Byte() = utf8.GetBytes(postData)

            Dim requestWriter As System.IO.Stream

            httpWebRequest.ContentType = contentType
            ' The length of the UTF-8 bytes, not the character count, is declared, since
            ' multi-byte characters make the two differ.
            httpWebRequest.ContentLength = PostBuffer.Length
            httpWebRequest.Method = postType
            httpWebRequest.Timeout = timeout

            ' Every key and value in the headers object is added to the request as a header.
            If Not headers Is Nothing Then
                Dim headerEnum As System.Collections.IDictionaryEnumerator = headers.GetEnumerator()
                While headerEnum.MoveNext()
                    httpWebRequest.Headers.Add(headerEnum.Current.Key, headerEnum.Current.Value)
                End While
            End If
            ' The body is written only when the method is POST, in any letter case; other methods
            ' send no body.
            If postType.ToUpper = "POST" Then
                requestWriter = httpWebRequest.GetRequestStream()
                requestWriter.Write(PostBuffer, 0, PostBuffer.Length)
                requestWriter.Close()
            End If
            Dim responseStream = httpWebRequest.GetResponse().GetResponseStream()
            Dim responseReader = New System.IO.StreamReader(responseStream, System.Text.Encoding.UTF8)
            Dim responseValue As String = responseReader.ReadToEnd()
            responseStream.Close()
            responseReader.Close()
            httpWebRequest = Nothing
            responseStream = Nothing
            responseReader = Nothing
            Return responseValue.ToString()

        Catch ex As Exception
            ' This exact message is passed back as the result, while any other failure gives ""
            ' plus a recorded error, so callers can react to a 410 reply specifically.
            If ex.Message = "The remote server returned an error: (410) Gone." Then
                Return ex.Message
            Else
                ErrorAdd("The remote request could not be processed.  An error occured. Error = " & ex.Message)
                Return ""
            End If
        End Try

    End Function

    ''' <summary>
    ''' UrlEncode writes spaces as "+", and those are replaced with "%20". A literal "+" in the
    ''' input was already encoded as "%2b", so the replacement only touches spaces: "a b+c" becomes
    ''' "a%20b%2bc".
    ''' </summary>
    Public Function URLSafe(ByVal href As String) As String
        Dim strRtn As String = System.Web.HttpUtility.UrlEncode(href).Replace("+", "%20")

        Return strRtn
    End Function
    'DataConnect.Call calls to the database for querries and operations
    'It is very similar to a WebOps call except that the user must be determined at the client.
    Public Function callServer(ByVal publicSiteAddress As String,
                               ByVal classCall As String,
                               ByVal method As String,
                               ByVal UserKey As Long, ByVal CompanyKey As Long, ByVal requestToken As String,
                               Optional ByVal inputParms As ASObject = Nothing) As ASObject


        ' Posts a class name, method name, auth token, request token and JSON parameters to the
        ' site's data.aspx, then deserializes the JSON reply into the returned ASObject. Each
        ' LogMessage call writes only when logging is switched on.
        Dim myWC As New MyWebClient
        LogMessage("Starting Call to VB")
        Dim nameValues As New System.Collections.Specialized.NameValueCollection
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
        Dim params As String = ""

        LogMessage("Starting Encrypting")
        Dim address As String
        ' Used as the "rt" field only when the caller passes no requestToken.
        Dim tranID As String = Encrypt("REQUEST_TOKEN_PLACEHOLDER")
        Dim authToken As String = getEncryptedAuthToken(UserKey, CompanyKey)
        LogMessage("Done Encrypting")

        Dim bytes() As Byte
        Dim JSon As New WelneLio.Framework.Converters.WJsonSerializer

        If Not inputParms Is Nothing Then
            LogMessage("json convert in TM Start")

            params = JSon.SerializeASObject(inputParms, "yyyy'-'MM'-'dd'T'HH':'mm':'ss")
            LogMessage("json convert in TM End params: " & params)
        Else
            LogMessage("no convert params: " & params)
        End If

        ' An address merely containing "localhost" uses /data.aspx at its root; others use
        ' /platinum/data.aspx. publicSiteAddress is appended to directly, with no slash
        ' normalisation as in realTimeNotification.
        If publicSiteAddress.IndexOf("localhost") > -1 Then
            address = publicSiteAddress & "/data.aspx"
        Else
            address = publicSiteAddress & "/platinum/data.aspx"
        End If
        LogMessage("Full Address: " & address)
        nameValues.Add("tranID", 0)
        nameValues.Add("c", classCall)
        nameValues.Add("m", method)
        nameValues.Add("a", authToken)
        ' A caller's request token takes priority over the encrypted fallback.
        If OverrideBlank(requestToken).Length > 0 Then
            nameValues.Add("rt", OverrideBlank(requestToken))
        Else
            nameValues.Add("rt", tranID)
        End If
        nameValues.Add("app", "internal") ' internal to pass in openrequesttokens
        nameValues.Add("params", params)
        Dim resp As String
        LogMessage("uploadValue Start")

        ' UploadValues sends the fields form-encoded with POST and returns the raw reply bytes,
        ' decoded below as UTF-8.
        bytes = myWC.UploadValues(address, "POST", nameValues)
        LogMessage("uploadValue End")

        resp = New System.Text.UTF8Encoding().GetString(bytes)

        Return JSon.DeserializeObject(resp)


    End Function

    ''' <summary>
    ''' Posts the same field names as the public overload, without a request token, and returns the
    ''' raw reply text instead of a deserialized object.
    ''' </summary>
    Private Function callServer(ByVal url As String, ByVal classCall As String, ByVal method As String, ByVal sql As String) As String
        Dim myWC As New System.Net.WebClient
        Dim nameValues As New System.Collections.Specialized.NameValueCollection
        Dim params As String = ""
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls12
        nameValues.Add("tranID", 0)
        nameValues.Add("c", classCall)
        nameValues.Add("m", method)
        nameValues.Add("a", "00000")
        params = "{sql'" & sql & "'}"
        nameValues.Add("params", params)
        Dim bytes() As Byte = myWC.UploadValues(url, "POST", nameValues)
        Return New System.Text.UTF8Encoding().GetString(bytes)
    End Function

    ''' <summary>
    ''' Encrypts "r|userKey|companyKey|expiry". r is a random 1 to 100 from Rnd, because Rnd is
    ''' below 1. The expiry is the current UTC time plus daysToExpire as text in the current
    ''' culture. userKey 7, companyKey 3 and r 42 encrypt "42|7|3|" plus that time. A non-empty
    ''' lastPositionText is appended after another "|".
    ''' </summary>
    Public Function getEncryptedAuthToken(ByVal userKey As Long, ByVal companyKey As Long, Optional ByVal daysToExpire As Long = 5, Optional ByVal lastPositionText As String = "") As String
        If lastPositionText.Length > 0 Then lastPositionText = "|" & lastPositionText
        Return Encrypt(CInt(Int((100 * Rnd()) + 1)) & "|" & OverrideBlank(userKey, 0, "") & "|" & OverrideBlank(companyKey, 0, "") & "|" & Date.Now.ToUniversalTime.AddDays(daysToExpire).ToString & lastPositionText)
    End Function
    'overload function so we can pass in an actual expiration time if needed such as when generating URl at the 
    Public Function getEncryptedAuthToken(ByVal userKey As Long, ByVal companyKey As Long, ByVal expireTime As String, Optional ByVal lastPositionText As String = "") As String
        If lastPositionText.Length > 0 Then lastPositionText = "|" & lastPositionText
        ' In VB, Nothing compares equal to "", so a Nothing expireTime also gets the default of
        ' five days from now in UTC. A numeric third argument selects the daysToExpire overload
        ' instead.
        If expireTime = "" Then expireTime = Date.Now.ToUniversalTime.AddDays(5).ToString
        Return Encrypt(CInt(Int((100 * Rnd()) + 1)) & "|" & OverrideBlank(userKey, 0, "") & "|" & OverrideBlank(companyKey, 0, "") & "|" & expireTime & lastPositionText)
    End Function

End Class
End Namespace

Imports System.Net

''' <summary>
''' GoogleSync (GoogleSyncEngine with GoogleSyncCalDAV): for each user folder the site (HTTP stand-in) lists, the
''' expired Google token is refreshed at accounts.google.com (HTTP stand-in), the events of the Google calendar are
''' read and sent to the site, the site's new items are put on the calendar and committed. The CalDAV host
''' apidata.googleusercontent.com is forwarded by the HTTP stand-in to radicale, which holds the calendar.
''' </summary>
Public Class GoogleSyncTests
    ''' <summary>
    ''' Every calendar these tests make sits under /caldav/ on this CalDAV server, and each test's
    ''' Finally deletes that collection, so the next test's MKCOL calls start from nothing. The
    ''' server must be running for the tests to pass.
    ''' </summary>
    Private Const RADICALE As String = "http://127.0.0.1:5232"

    ''' <summary>
    ''' Sends one raw request and returns the response text; with a body the content type is
    ''' text/calendar and the text goes out UTF-8 encoded. GetResponse throws a WebException on an
    ''' error status, so a failed MKCOL, PUT or GET fails the test at once.
    ''' </summary>
    Private Shared Function Send(sMethod As String, sUrl As String, Optional sBody As String = Nothing) As String
        Dim oRequest = CType(WebRequest.Create(sUrl), HttpWebRequest)
        oRequest.Method = sMethod
        If sBody IsNot Nothing Then
            oRequest.ContentType = "text/calendar"
            Using s = oRequest.GetRequestStream()
                Dim data = System.Text.Encoding.UTF8.GetBytes(sBody)
                s.Write(data, 0, data.Length)
            End Using
        End If
        ' Both the response and its reader are disposed once the text has been read.
        Using oResponse = oRequest.GetResponse(), sr As New StreamReader(oResponse.GetResponseStream())
            Return sr.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' A fresh calendar on radicale where folder sFolderID's CalDAV path leads, holding sFile with the lines asLines,
    ''' each VEVENT stamped an hour ago; returns the calendar's address.
    ''' </summary>
    Private Shared Function NewCalendar(sFolderID As String, sFile As String, ParamArray asLines As String()) As String
        Dim sCalendar As String = RADICALE & "/caldav/v2/" & sFolderID & "/events/"
        ' Each parent collection is created in turn, from /caldav/ down to the folder, so
        ' MKCALENDAR has a parent to make the calendar in.
        Send("MKCOL", RADICALE & "/caldav/")
        Send("MKCOL", RADICALE & "/caldav/v2/")
        Send("MKCOL", RADICALE & "/caldav/v2/" & sFolderID & "/")
        Send("MKCALENDAR", sCalendar)
        PutEvents(sCalendar & sFile, asLines)
        Return sCalendar
    End Function

    ''' <summary>Stores the VEVENT lines as one calendar file, each event stamped an hour ago.</summary>
    Private Shared Sub PutEvents(sUrl As String, ParamArray asLines As String())
        ' The format gives UTC basic iCalendar time; at 2026-12-22 10:30 UTC the stamp is
        ' 20261222T093000Z.
        Dim sStamp As String = DateTime.UtcNow.AddHours(-1).ToString("yyyyMMdd\THHmmss\Z")
        ' The lines are wrapped in a VCALENDAR with version and product lines and joined by CRLF,
        ' and the trailing empty string ends the file on a CRLF. Replace then puts DTSTAMP,
        ' CREATED and LAST-MODIFIED right after each BEGIN:VEVENT, so an overriding occurrence in
        ' the same file is stamped as well as its series.
        Send("PUT", sUrl, String.Join(vbCrLf, {"BEGIN:VCALENDAR", "VERSION:2.0", "PRODID:-//test//EN"}.Concat(asLines).Concat({"END:VCALENDAR", ""})).
            Replace("BEGIN:VEVENT", String.Join(vbCrLf, "BEGIN:VEVENT", "DTSTAMP:" & sStamp, "CREATED:" & sStamp, "LAST-MODIFIED:" & sStamp)))
    End Sub

    ''' <summary>User 5's Work calendar (folder 8, sync folder 3, linked to Google as sFolderID), as the site lists it.</summary>
    Private Shared Function Work(sFolderID As String) As XElement
        ' The user and company keys go out encrypted with Utilities.Encrypt, while
        ' applicationUserKey and the folder's userKey stay plain.
        Dim u As New Utilities
        ' Sync folder 3 is the key the processing-flag calls record for this folder.
        ' googleAuthToken is non-empty, and folderID names the calendar whose path NewCalendar
        ' built.
        Return <folders applicationUserKey="5" userKey=<%= u.Encrypt("5", True, False) %> companyKey=<%= u.Encrypt("1", True, False) %>
                   systemEmail="system@example.com" dorlemexID="u5" timeZoneIndex="35">
                   <folder userID="u5@example.com" password="">
                       <applicationCMFolderKey>8</applicationCMFolderKey><syncFolderKey>3</syncFolderKey>
                       <googleAuthToken>linked</googleAuthToken><userKey>5</userKey><folderID><%= sFolderID %></folderID>
                       <folderName>Work</folderName><folderType>tCalendar</folderType><syncDirection>2</syncDirection><lastSync/>
                   </folder>
               </folders>
    End Function

    ''' <summary>The details of the Work calendar in the site's Sync reply.</summary>
    Private Shared Function Details(sFolderID As String) As XElement
        ' The folderID and both keys match Work, tying the Sync reply's items to that folder.
        Return <details><folderID><%= sFolderID %></folderID><applicationCMFolderKey>8</applicationCMFolderKey><syncFolderKey>3</syncFolderKey></details>
    End Function

    ''' <summary>The site's replies to getUsers (oUsers) and Sync (oItems); the CalDAV host forwarded to radicale.</summary>
    Private Shared Function Site(oUsers As XElement, oItems As XElement) As XElement()
        Return {<reply method="POST" host="localhost" bodyContains="&lt;action&gt;getUsers&lt;/action&gt;"><body><%= oUsers.ToString(SaveOptions.DisableFormatting) %></body></reply>,
                <reply method="POST" host="localhost" bodyContains="&lt;action&gt;Sync&lt;/action&gt;"><body><%= oItems.ToString(SaveOptions.DisableFormatting) %></body></reply>,
                <reply host="apidata.googleusercontent.com" path="/caldav/*" forward=<%= RADICALE %>/>}
    End Function

    ''' <summary>The user's Google tokens: sToken, expiring at sExpires, and refresh token rt-1 expiring at sRefreshExpires (Nothing: none stored) (lTimes: answered that often, 0: always).</summary>
    Private Shared Function GoogleAuth(sToken As String, sExpires As String, Optional lTimes As Integer = 0, Optional sRefreshExpires As String = "2099-01-01 00:00:00") As XElement
        ' A Nothing attribute value leaves the attribute out of a VB XML literal. With lTimes 0
        ' the times attribute is dropped, so the reply answers every call; with sRefreshExpires
        ' Nothing the refresh expiry column gets no value. ServerDate is now, so an expiry in 2020
        ' is past and one in 2099 is not.
        Return <reply proc="sptUserPreferenceGetGoogleAuth" times=<%= If(lTimes > 0, CStr(lTimes), Nothing) %>>
                   <result>
                       <col name="GoogleCalendarAuthToken" type="varchar(100)"/><col name="GoogleCalendarAuthTokenExpires" type="datetime"/>
                       <col name="GoogleCalendarRefreshToken" type="varchar(100)"/><col name="GoogleCalendarRefreshTokenExpires" type="datetime"/>
                       <col name="ServerDate" type="datetime"/>
                       <row GoogleCalendarAuthToken=<%= sToken %> GoogleCalendarAuthTokenExpires=<%= sExpires %> GoogleCalendarRefreshToken="rt-1"
                           GoogleCalendarRefreshTokenExpires=<%= sRefreshExpires %> ServerDate=<%= Now.ToString("yyyy-MM-dd HH:mm:ss") %>/>
                   </result>
               </reply>
    End Function

    <Fact>
    Public Sub CalendarEventGoesToSiteAndSiteItemGoesToCalendar()
        ' A new folder ID per run gives each test its own calendar path.
        Dim sFolderID As String = "cal-" & Guid.NewGuid.ToString("N")
        ' The event lies three days ahead, 12:00 to 13:00 UTC.
        Dim sCalendar As String = NewCalendar(sFolderID, "google-evt-1.ics", "BEGIN:VEVENT", "UID:google-evt-1",
            "DTSTART:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T120000Z", "DTEND:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T130000Z",
            "SUMMARY:Team lunch", "LOCATION:Cafe", "STATUS:CONFIRMED", "END:VEVENT")

        Dim oUsers = <response><%= Work(sFolderID) %></response>
        ' Item 77 has no googleUID or dataStoreItemID, so it is new to Google; its uid
        ' dorlemex-evt-77 becomes the calendar file name and the googleUID in the commit.
        Dim oItems = <response><folder>
                         <%= Details(sFolderID) %>
                         <add><event>
                             <parentApplicationItemKey>0</parentApplicationItemKey><applicationItemKey>77</applicationItemKey><deleted>0</deleted>
                             <allDayEvent>0</allDayEvent><startDateTime>12/22/2026 09:00:00</startDateTime><endDateTime>12/22/2026 10:00:00</endDateTime>
                             <subject>Budget review</subject><body>Bring Q4 numbers</body><location>Room 2</location><uid>dorlemex-evt-77</uid>
                             <googleUID/><dataStoreItemID/><sequence>0</sequence><showTimeAs>3</showTimeAs><isPrivate>0</isPrivate>
                             <reminder>0</reminder><isRecurring>0</isRecurring>
                         </event></add>
                     </folder></response>
        ' The token endpoint answers with at-new, and with no times limit it answers any number of
        ' refreshes.
        Dim oHttp = <script>
                        <%= Site(oUsers, oItems) %>
                        <reply method="POST" host="localhost" bodyContains="&lt;action&gt;Commit&lt;/action&gt;"><body>&lt;response/&gt;</body></reply>
                        <reply method="POST" host="accounts.google.com" path="/o/oauth2/token">
                            <header name="Content-Type">application/json</header><body>{"access_token": "at-new", "expires_in": 3599}</body>
                        </reply>
                    </script>
        ' The first token load, answered once, sees at-old expired in 2020 and so refreshes; later
        ' loads get at-new, valid to 2099. sptSyncFolderIsProcessing returns 1 on each call.
        Dim oSql = <script>
                       <%= GoogleAuth("at-old", "2020-01-01 00:00:00", 1) %>
                       <%= GoogleAuth("at-new", "2099-01-01 00:00:00") %>
                       <reply proc="sptSyncFolderIsProcessing" return="1"/>
                   </script>
        Try
            Using h As New JobHarness(oSql.ToString, oHttp.ToString, bHttps:=True)
                ' The client ID and secret are set for the refresh request to Google.
                h.Settings.GoogleCalendarOAuthClientID = "client-1"
                h.Settings.GoogleCalendarOAuthClientSecret = "secret-1"
                h.Run(Support.Process.enService.GoogleSync)

                Dim oLog = h.Http.Log
                ' The refresh posts the stored refresh token rt-1.
                Assert.Contains("refresh_token=rt-1", oLog.Single(Function(r) r.Host = "accounts.google.com").Body)
                ' The refreshed token is saved back through sptUserPreferenceUpdateGoogleAuth.
                Assert.Equal("at-new", h.Calls("sptUserPreferenceUpdateGoogleAuth").Single().Param("@GoogleAuthToken"))
                ' Every CalDAV request forwarded to radicale carries the new token as a Bearer
                ' header, and none uses at-old.
                Assert.All(oLog.Where(Function(r) r.Host = "apidata.googleusercontent.com"), Sub(r) Assert.Equal("Bearer at-new", r.Headers("Authorization")))
                ' The calendar's event reached the site in the Sync request.
                Dim sSync As String = oLog.Single(Function(r) r.Body.Contains("<action>Sync</action>")).Body
                ' Text fields reach the site wrapped in CDATA.
                Assert.Contains("<subject><![CDATA[Team lunch]]></subject>", sSync)
                Assert.Contains("<uid><![CDATA[google-evt-1]]></uid>", sSync)
                ' The site's item is on the calendar, and the commit carries its Google id.
                Dim sIcs As String = Send("GET", sCalendar & "dorlemex-evt-77.ics")
                ' The site's uid plus .ics is the file name the job stores the event under.
                Assert.Contains("SUMMARY:Budget review", sIcs)
                ' The site's 09:00 start is written as 09:00 UTC, unshifted, for this folder.
                Assert.Contains("DTSTART:20261222T090000Z", sIcs)
                Assert.Contains("<googleUID>dorlemex-evt-77</googleUID>", oLog.Single(Function(r) r.Body.Contains("<action>Commit</action>")).Body)
                ' The flag is set to 1 before the folder syncs and back to 0 after, and at no
                ' other time.
                Assert.Equal({"1", "0"}, h.Calls("sptSyncFolderIsProcessing").Select(Function(r) CStr(r.Param("@IsProcessing"))).ToArray())
            End Using
        Finally
            ' The Finally runs even when an assertion fails, deleting the whole /caldav/ tree.
            Send("DELETE", RADICALE & "/caldav/")
        End Try
    End Sub

    ''' <summary>
    ''' With no refresh-token expiry stored, each of the folder's two token loads (credentials, then events) refreshes
    ''' once and starts no further refresh; the reminder e-mail for the next user's folder at 30 login attempts carries
    ''' none of the synced folder's events.
    ''' </summary>
    <Fact>
    Public Sub TokenRefreshedOnceAndReminderCarriesNoEventsOfEarlierFolder()
        Dim u As New Utilities
        Dim sFolderID As String = "cal-" & Guid.NewGuid.ToString("N")
        ' The returned address is not kept, since this test only reads what the job sends to the
        ' site.
        NewCalendar(sFolderID, "google-evt-2.ics", "BEGIN:VEVENT", "UID:google-evt-2",
            "DTSTART:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T120000Z", "DTEND:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T130000Z",
            "SUMMARY:Team lunch", "STATUS:CONFIRMED", "END:VEVENT")

        ' User 6's folder has no folderID or googleAuthToken, only 30 login attempts, and it is
        ' listed after user 5's Work folder.
        Dim oUsers = <response>
                         <%= Work(sFolderID) %>
                         <folders applicationUserKey="6" userKey=<%= u.Encrypt("6", True, False) %> companyKey=<%= u.Encrypt("1", True, False) %>
                             systemEmail="system@example.com" dorlemexID="u6" timeZoneIndex="35" email="u6@example.com">
                             <folder userID="u6@example.com" password="" loginAttempts="30">
                                 <applicationCMFolderKey>9</applicationCMFolderKey><syncFolderKey>42</syncFolderKey><folderName>Home</folderName>
                             </folder>
                         </folders>
                     </response>
        ' The reply without an action answers the commit, the e-mail and any other post to the
        ' site with an empty response; the token endpoint is limited to two answers.
        Dim oHttp = <script>
                        <%= Site(oUsers, <response><folder><%= Details(sFolderID) %></folder></response>) %>
                        <reply method="POST" host="localhost"><body>&lt;response/&gt;</body></reply>
                        <reply method="POST" host="accounts.google.com" path="/o/oauth2/token" times="2">
                            <header name="Content-Type">application/json</header><body>{"access_token": "at-new", "expires_in": 3599}</body>
                        </reply>
                    </script>
        ' Both token loads come back with no refresh-token expiry; the first, answered once, holds
        ' the expired at-old, and every later load gets at-new.
        Dim oSql = <script>
                       <%= GoogleAuth("at-old", "2020-01-01 00:00:00", 1, Nothing) %>
                       <%= GoogleAuth("at-new", "2099-01-01 00:00:00", 0, Nothing) %>
                       <reply proc="sptSyncFolderIsProcessing" return="1"/>
                   </script>
        Try
            Using h As New JobHarness(oSql.ToString, oHttp.ToString, bHttps:=True)
                h.Settings.GoogleCalendarOAuthClientID = "client-1"
                h.Settings.GoogleCalendarOAuthClientSecret = "secret-1"
                h.Run(Support.Process.enService.GoogleSync)

                Dim oLog = h.Http.Log
                ' Exactly two refresh requests, matching the two answers the endpoint allows.
                Assert.Equal(2, oLog.Where(Function(r) r.Host = "accounts.google.com").Count())
                Assert.Contains("<uid><![CDATA[google-evt-2]]></uid>", oLog.Single(Function(r) r.Body.Contains("<action>Sync</action>")).Body)
                ' The e-mail request is picked out by its action and carries the folder's login
                ' attempts.
                Dim sEmail As String = oLog.Single(Function(r) r.Body.Contains("<action>email</action>")).Body
                Assert.Contains("<loginAttempts>30</loginAttempts>", sEmail)
                ' The synced folder's event uid must not appear in the next user's e-mail.
                Assert.DoesNotContain("google-evt-2", sEmail)
            End Using
        Finally
            Send("DELETE", RADICALE & "/caldav/")
        End Try
    End Sub

    ''' <summary>
    ''' A folder at 30 login attempts with no reminder sent yet gets the reminder e-mail, and the next user syncs: a weekly
    ''' series at 09:00 with two EXDATEs, a DISPLAY alarm of -PT15M before an EMAIL one and a cancelled moved occurrence
    ''' reaches the site, as does another series' occurrence moved from that same instant; the site deletes one occurrence,
    ''' moves another with a 45-minute reminder and adds a Tuesday/Thursday series starting 09:30, ending by date.
    ''' </summary>
    <Fact>
    Public Sub SeriesExceptionsAlarmsAndEarlyTimesGoBothWays()
        Dim u As New Utilities
        Dim sFolderID As String = "cal-" & Guid.NewGuid.ToString("N")
        ' Standup repeats weekly from 16 Dec 2026 09:00 UTC, skips 23 and 30 Dec, and has a
        ' DISPLAY alarm 15 minutes before and an EMAIL one 30 minutes before. Its 6 Jan 2027
        ' occurrence is moved to 11:00 and cancelled.
        Dim sCalendar As String = NewCalendar(sFolderID, "google-series.ics",
            "BEGIN:VEVENT", "UID:google-series", "DTSTART:20261216T090000Z", "DTEND:20261216T100000Z", "RRULE:FREQ=WEEKLY",
            "EXDATE:20261223T090000Z,20261230T090000Z", "SUMMARY:Standup", "STATUS:CONFIRMED",
            "BEGIN:VALARM", "ACTION:DISPLAY", "TRIGGER:-PT15M", "DESCRIPTION:Standup", "END:VALARM",
            "BEGIN:VALARM", "ACTION:EMAIL", "TRIGGER:-PT30M", "DESCRIPTION:Standup", "SUMMARY:Standup", "END:VALARM", "END:VEVENT",
            "BEGIN:VEVENT", "UID:google-series", "RECURRENCE-ID:20270106T090000Z", "DTSTART:20270106T110000Z",
            "DTEND:20270106T120000Z", "SUMMARY:Standup", "STATUS:CANCELLED", "END:VEVENT")
        ' Review is a second weekly series from the same 16 Dec 09:00 start, whose 6 Jan
        ' occurrence moves to 15:00, so both series have an override for the instant
        ' 20270106T090000Z.
        PutEvents(sCalendar & "google-review.ics",
            "BEGIN:VEVENT", "UID:google-review", "DTSTART:20261216T090000Z", "DTEND:20261216T093000Z", "RRULE:FREQ=WEEKLY", "SUMMARY:Review", "END:VEVENT",
            "BEGIN:VEVENT", "UID:google-review", "RECURRENCE-ID:20270106T090000Z", "DTSTART:20270106T150000Z", "DTEND:20270106T153000Z",
            "SUMMARY:Review moved", "END:VEVENT")

        ' User 6's folder comes first, so its reminder and processing flags come before those of
        ' the Work folder.
        Dim oUsers = <response>
                         <folders applicationUserKey="6" userKey=<%= u.Encrypt("6", True, False) %> companyKey=<%= u.Encrypt("1", True, False) %>
                             systemEmail="system@example.com" dorlemexID="u6" timeZoneIndex="35" email="u6@example.com">
                             <folder userID="u6@example.com" password="" loginAttempts="30">
                                 <applicationCMFolderKey>9</applicationCMFolderKey><syncFolderKey>42</syncFolderKey><folderName>Home</folderName>
                             </folder>
                         </folders>
                         <%= Work(sFolderID) %>
                     </response>
        ' Items 91 and 92 belong to the site's series 900: 91 deletes the occurrence originally at
        ' 20 Jan 2027 09:00, and 92 moves one to 13 Jan 13:00 to 14:00 with a 45-minute reminder.
        ' Item 78 is a new weekly series on Tuesday and Thursday from 5 Jan 09:30, ending by date
        ' on 25 Feb 2027.
        Dim oItems = <response><folder>
                         <%= Details(sFolderID) %>
                         <add>
                             <event>
                                 <parentApplicationItemKey>900</parentApplicationItemKey><applicationItemKey>91</applicationItemKey><deleted>1</deleted>
                                 <allDayEvent>0</allDayEvent><originalStart>01/20/2027 09:00:00</originalStart><googleUID/><dataStoreItemID/>
                             </event>
                             <event>
                                 <parentApplicationItemKey>900</parentApplicationItemKey><applicationItemKey>92</applicationItemKey><deleted>0</deleted>
                                 <allDayEvent>0</allDayEvent><startDateTime>01/13/2027 13:00:00</startDateTime><endDateTime>01/13/2027 14:00:00</endDateTime>
                                 <subject>Standup</subject><body/><location/><googleUID/><dataStoreItemID/>
                                 <showTimeAs>3</showTimeAs><isPrivate>0</isPrivate><reminder>45</reminder>
                             </event>
                             <event>
                                 <parentApplicationItemKey>0</parentApplicationItemKey><applicationItemKey>78</applicationItemKey><deleted>0</deleted>
                                 <allDayEvent>0</allDayEvent><startDateTime>01/05/2027 09:30:00</startDateTime><endDateTime>01/05/2027 10:00:00</endDateTime>
                                 <subject>Gym</subject><body/><location/><uid>dorlemex-series-78</uid><googleUID/><dataStoreItemID/><sequence>0</sequence>
                                 <showTimeAs>3</showTimeAs><isPrivate>0</isPrivate><reminder>0</reminder><isRecurring>1</isRecurring>
                                 <recurFrequency>WEEKLY</recurFrequency><recurEndType>date</recurEndType><recurrenceRangeEnd>02/25/2027</recurrenceRangeEnd>
                                 <recurInterval>1</recurInterval><recurByMonthDay>0</recurByMonthDay><recurBySetPos>0</recurBySetPos>
                                 <recur_SU>0</recur_SU><recur_MO>0</recur_MO><recur_TU>1</recur_TU><recur_WE>0</recur_WE><recur_TH>1</recur_TH><recur_FR>0</recur_FR><recur_SA>0</recur_SA>
                             </event>
                         </add>
                     </folder></response>
        Dim oHttp = <script>
                        <%= Site(oUsers, oItems) %>
                        <reply method="POST" host="localhost"><body>&lt;response/&gt;</body></reply>
                    </script>
        ' at-1 is valid to 2099, so no refresh is needed and no token reply exists. sptCalendarGet
        ' ties the site's series to Google UID google-series starting 16 Dec 2026 09:00, the
        ' series the site's exceptions are applied to.
        Dim oSql = <script>
                       <%= GoogleAuth("at-1", "2099-01-01 00:00:00") %>
                       <reply proc="sptCalendarGet">
                           <result>
                               <col name="GoogleUID" type="varchar(100)"/><col name="OriginalUID" type="varchar(100)"/><col name="EventStart" type="datetime"/>
                               <row GoogleUID="google-series" OriginalUID="google-series" EventStart="2026-12-16 09:00:00"/>
                           </result>
                       </reply>
                       <reply proc="sptSyncFolderIsProcessing" return="1"/>
                   </script>
        Try
            Using h As New JobHarness(oSql.ToString, oHttp.ToString, bHttps:=True)
                h.Run(Support.Process.enService.GoogleSync)

                Dim oLog = h.Http.Log
                ' The reminder e-mail went to the site, and both folders' processing flags were set and cleared.
                Assert.Contains("<loginAttempts>30</loginAttempts>", oLog.Single(Function(r) r.Body.Contains("<action>email</action>")).Body)
                ' The flags follow the listing order: folder 42 of user 6 is set and cleared
                ' before folder 3 of user 5.
                Assert.Equal({"42:1", "42:0", "3:1", "3:0"}, h.Calls("sptSyncFolderIsProcessing").Select(Function(r) r.Param("@SyncFolderKey") & ":" & r.Param("@IsProcessing")).ToArray())
                ' Both EXDATEs, the first alarm's 15 minutes and the cancelled occurrence reached the site.
                Dim sSync As String = oLog.Single(Function(r) r.Body.Contains("<action>Sync</action>")).Body
                ' Each EXDATE becomes a Date rendered with CStr in the current culture, and the
                ' dates are joined by "|". In en-US this gives "12/23/2026 9:00:00 AM|12/30/2026
                ' 9:00:00 AM"; the expected text is built the same way.
                Assert.Contains("<deletedExceptions><![CDATA[" & CStr(#12/23/2026 9:00:00 AM#) & "|" & CStr(#12/30/2026 9:00:00 AM#) & "]]>", sSync)
                ' The first alarm, DISPLAY at -PT15M, gives the offset; the EMAIL alarm's 30
                ' minutes is not used.
                Assert.Contains("<reminderOffset><![CDATA[15]]></reminderOffset>", sSync)
                ' The cancelled 6 Jan occurrence is sent with attendee status 3.
                Assert.Contains("<attendeeStatus><![CDATA[3]]></attendeeStatus>", sSync)
                ' Review's moved occurrence arrives although the cancelled Standup override has
                ' the same RECURRENCE-ID, so overrides are kept apart per series.
                Assert.Contains("<subject><![CDATA[Review moved]]></subject>", sSync)
                ' The series keeps its earlier moved occurrence, and the one moved now carries the site's reminder on its EMAIL alarm.
                Dim sSeries As String = Send("GET", sCalendar & "google-series.ics")
                ' The occurrence of 20 Jan 09:00 that the site deleted now appears in the series
                ' file.
                Assert.Contains("20270120T090000Z", sSeries)
                ' The cancelled 6 Jan override survives the writing of the site's changes.
                Assert.Contains("RECURRENCE-ID:20270106T090000Z", sSeries)
                ' Splitting on BEGIN:VEVENT yields one part per event. Single requires exactly one
                ' override for the 13 Jan slot, which item 92 moved to 13:00 while its
                ' RECURRENCE-ID stays at the original 09:00.
                Dim sMoved As String = sSeries.Split({"BEGIN:VEVENT"}, StringSplitOptions.None).Single(Function(s) s.Contains("RECURRENCE-ID:20270113T090000Z"))
                ' -PT45M is the site's 45-minute reminder as an iCalendar duration before the
                ' start.
                Assert.Contains("TRIGGER:-PT45M", sMoved)
                ' The Tuesday/Thursday series is on the calendar, ending at its 09:30 start time.
                Assert.Contains("UNTIL=20270226T093000Z", Send("GET", sCalendar & "dorlemex-series-78.ics"))
            End Using
        Finally
            ' As in the other tests, the tree is removed even when an assertion fails.
            Send("DELETE", RADICALE & "/caldav/")
        End Try
    End Sub
End Class

Imports System.Net
Imports System.Xml.Linq

''' <summary>
''' GoogleSync (GoogleSyncEngine with GoogleSyncCalDAV): for each user folder the site (HTTP stand-in) lists, the
''' expired Google token is refreshed at accounts.google.com (HTTP stand-in), the events of the Google calendar are
''' read and sent to the site, the site's new items are put on the calendar and committed. The CalDAV host
''' apidata.googleusercontent.com is forwarded by the HTTP stand-in to radicale, which holds the calendar.
''' </summary>
Public Class GoogleSyncTests
    Private Const RADICALE As String = "http://127.0.0.1:5232"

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
        Using oResponse = oRequest.GetResponse(), sr As New StreamReader(oResponse.GetResponseStream())
            Return sr.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub CalendarEventGoesToSiteAndSiteItemGoesToCalendar()
        Dim u As New Utilities
        Dim sFolderID As String = "cal-" & Guid.NewGuid.ToString("N")
        Dim sCalendar As String = RADICALE & "/caldav/v2/" & sFolderID & "/events/"
        Dim sStamp As String = DateTime.UtcNow.AddHours(-1).ToString("yyyyMMdd\THHmmss\Z")
        Send("MKCOL", RADICALE & "/caldav/")
        Send("MKCOL", RADICALE & "/caldav/v2/")
        Send("MKCOL", RADICALE & "/caldav/v2/" & sFolderID & "/")
        Send("MKCALENDAR", sCalendar)
        Send("PUT", sCalendar & "google-evt-1.ics", String.Join(vbCrLf, {"BEGIN:VCALENDAR", "VERSION:2.0", "PRODID:-//test//EN",
            "BEGIN:VEVENT", "UID:google-evt-1", "DTSTAMP:" & sStamp, "CREATED:" & sStamp, "LAST-MODIFIED:" & sStamp,
            "DTSTART:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T120000Z", "DTEND:" & DateTime.UtcNow.AddDays(3).ToString("yyyyMMdd") & "T130000Z",
            "SUMMARY:Team lunch", "LOCATION:Cafe", "STATUS:CONFIRMED", "END:VEVENT", "END:VCALENDAR", ""}))

        Dim oUsers = <response>
                         <folders applicationUserKey="5" userKey=<%= u.Encrypt("5", True, False) %> companyKey=<%= u.Encrypt("1", True, False) %>
                             systemEmail="system@example.com" dorlemexID="u5" timeZoneIndex="35">
                             <folder userID="u5@example.com" password="">
                                 <applicationCMFolderKey>8</applicationCMFolderKey><syncFolderKey>3</syncFolderKey>
                                 <googleAuthToken>linked</googleAuthToken><userKey>5</userKey><folderID><%= sFolderID %></folderID>
                                 <folderName>Work</folderName><folderType>tCalendar</folderType><syncDirection>2</syncDirection><lastSync/>
                             </folder>
                         </folders>
                     </response>
        Dim oItems = <response><folder>
                         <details><folderID><%= sFolderID %></folderID><applicationCMFolderKey>8</applicationCMFolderKey><syncFolderKey>3</syncFolderKey></details>
                         <add><event>
                             <parentApplicationItemKey>0</parentApplicationItemKey><applicationItemKey>77</applicationItemKey><deleted>0</deleted>
                             <allDayEvent>0</allDayEvent><startDateTime>12/22/2026 09:00:00</startDateTime><endDateTime>12/22/2026 10:00:00</endDateTime>
                             <subject>Budget review</subject><body>Bring Q4 numbers</body><location>Room 2</location><uid>dorlemex-evt-77</uid>
                             <googleUID/><dataStoreItemID/><sequence>0</sequence><showTimeAs>3</showTimeAs><isPrivate>0</isPrivate>
                             <reminder>0</reminder><isRecurring>0</isRecurring>
                         </event></add>
                     </folder></response>
        Dim oHttp = <script>
                        <reply method="POST" host="localhost" bodyContains="&lt;action&gt;getUsers&lt;/action&gt;"><body><%= oUsers.ToString(SaveOptions.DisableFormatting) %></body></reply>
                        <reply method="POST" host="localhost" bodyContains="&lt;action&gt;Sync&lt;/action&gt;"><body><%= oItems.ToString(SaveOptions.DisableFormatting) %></body></reply>
                        <reply method="POST" host="localhost" bodyContains="&lt;action&gt;Commit&lt;/action&gt;"><body>&lt;response/&gt;</body></reply>
                        <reply method="POST" host="accounts.google.com" path="/o/oauth2/token">
                            <header name="Content-Type">application/json</header><body>{"access_token": "at-new", "expires_in": 3599}</body>
                        </reply>
                        <reply host="apidata.googleusercontent.com" path="/caldav/*" forward=<%= RADICALE %>/>
                    </script>
        Dim oSql = <script>
                       <reply proc="sptUserPreferenceGetGoogleAuth" times="1">
                           <result>
                               <col name="GoogleCalendarAuthToken" type="varchar(100)"/><col name="GoogleCalendarAuthTokenExpires" type="datetime"/>
                               <col name="GoogleCalendarRefreshToken" type="varchar(100)"/><col name="GoogleCalendarRefreshTokenExpires" type="datetime"/>
                               <col name="ServerDate" type="datetime"/>
                               <row GoogleCalendarAuthToken="at-old" GoogleCalendarAuthTokenExpires="2020-01-01 00:00:00" GoogleCalendarRefreshToken="rt-1"
                                   GoogleCalendarRefreshTokenExpires="2099-01-01 00:00:00" ServerDate=<%= Now.ToString("yyyy-MM-dd HH:mm:ss") %>/>
                           </result>
                       </reply>
                       <reply proc="sptUserPreferenceGetGoogleAuth">
                           <result>
                               <col name="GoogleCalendarAuthToken" type="varchar(100)"/><col name="GoogleCalendarAuthTokenExpires" type="datetime"/>
                               <col name="GoogleCalendarRefreshToken" type="varchar(100)"/><col name="GoogleCalendarRefreshTokenExpires" type="datetime"/>
                               <col name="ServerDate" type="datetime"/>
                               <row GoogleCalendarAuthToken="at-new" GoogleCalendarAuthTokenExpires="2099-01-01 00:00:00" GoogleCalendarRefreshToken="rt-1"
                                   GoogleCalendarRefreshTokenExpires="2099-01-01 00:00:00" ServerDate=<%= Now.ToString("yyyy-MM-dd HH:mm:ss") %>/>
                           </result>
                       </reply>
                       <reply proc="sptSyncFolderIsProcessing" return="1"/>
                   </script>
        Try
            Using h As New JobHarness(oSql.ToString, oHttp.ToString, bHttps:=True)
                h.Settings.GoogleCalendarOAuthClientID = "client-1"
                h.Settings.GoogleCalendarOAuthClientSecret = "secret-1"
                h.Run(Support.Process.enService.GoogleSync)

                Dim oLog = h.Http.Log
                Assert.Contains("refresh_token=rt-1", oLog.Single(Function(r) r.Host = "accounts.google.com").Body)
                Assert.Equal("at-new", h.Calls("sptUserPreferenceUpdateGoogleAuth").Single().Param("@GoogleAuthToken"))
                Assert.All(oLog.Where(Function(r) r.Host = "apidata.googleusercontent.com"), Sub(r) Assert.Equal("Bearer at-new", r.Headers("Authorization")))
                ' The calendar's event reached the site in the Sync request.
                Dim sSync As String = oLog.Single(Function(r) r.Body.Contains("<action>Sync</action>")).Body
                Assert.Contains("<subject><![CDATA[Team lunch]]></subject>", sSync)
                Assert.Contains("<uid><![CDATA[google-evt-1]]></uid>", sSync)
                ' The site's item is on the calendar, and the commit carries its Google id.
                Dim sIcs As String = Send("GET", sCalendar & "dorlemex-evt-77.ics")
                Assert.Contains("SUMMARY:Budget review", sIcs)
                Assert.Contains("DTSTART:20261222T090000Z", sIcs)
                Assert.Contains("<googleUID>dorlemex-evt-77</googleUID>", oLog.Single(Function(r) r.Body.Contains("<action>Commit</action>")).Body)
                Assert.Equal({"1", "0"}, h.Calls("sptSyncFolderIsProcessing").Select(Function(r) CStr(r.Param("@IsProcessing"))).ToArray())
            End Using
        Finally
            Send("DELETE", RADICALE & "/caldav/")
        End Try
    End Sub
End Class

' Stand-in for nsoftware.IPWorksSSL.Caldavs and its helper types (the component is not served):
' CalDAV over HTTP(S) with iCalendar read and written by hand. Only what
' src/Support/GoogleSyncCalDAV.vb uses. Property values are the iCalendar text as it stands
' (no unescaping; dates as yyyyMMdd or yyyyMMddTHHmmss[Z]); the caller escapes and unescapes.
Imports System.Net
Imports System.Xml

Namespace nsoftware.IPWorksSSL
    Public Enum CaldavsAuthSchemes
        authOAuth
    End Enum

    Public Enum CaldavsEventTypes
        vtEvent
    End Enum

    Public Enum VEventTypes
        vtEvent
    End Enum

    Public Enum Actions
        aAudio
        aDisplay
        aEmail
    End Enum

    Public Class IPWorksSSLException
        Inherits Exception
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class CaldavsEventDetailsEventArgs
        Inherits EventArgs
    End Class

    Public Class CalAlarm
        Public Property Action As Actions = Actions.aDisplay
        Public Property Message As String = ""
        ''' <summary>A duration such as "-P0DT0H30M0S" or a UTC time yyyyMMddTHHmmssZ.</summary>
        Public Property Trigger As String = ""
    End Class

    Public Class CalRecurrence
        Public Property Rule As String = ""
        Public Property RecurrenceId As String = ""
        ''' <summary>Comma-separated EXDATE values.</summary>
        Public Property ExceptionDates As String = ""
    End Class

    Public Class CalReportFilter
        Public Property EventType As VEventTypes = VEventTypes.vtEvent
        Public Property ReturnCalendarData As Boolean = True
        ''' <summary>Time-range start and end, yyyyMMddTHHmmssZ; empty leaves that side open.</summary>
        Public Property StartDate As String = ""
        Public Property EndDate As String = ""
        ''' <summary>A property name the events must have (prop-filter).</summary>
        Public Property [Property] As String = ""
        ''' <summary>An XML filter element that replaces the one built from the other fields.</summary>
        Public Property CustomFilter As String = ""
    End Class

    Public Class Caldavs
        Private Const CALDAV_NS As String = "urn:ietf:params:xml:ns:caldav"
        Private Const CALENDAR_BEGIN As String = "BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:-//WelneLio//Caldavs stand-in//EN" & vbCrLf

        ''' <summary>Raised by GetCalendarReport once per VEVENT, with the event's fields loaded.</summary>
        Public Event OnEventDetails(sender As Object, e As CaldavsEventDetailsEventArgs)

        ''' <summary>Accepted and ignored.</summary>
        Public Property RuntimeLicense As String = ""
        ''' <summary>An OAuth access token, sent as "Authorization: Bearer ...".</summary>
        Public Property Authorization As String = ""
        Public Property AuthScheme As CaldavsAuthSchemes = CaldavsAuthSchemes.authOAuth
        ''' <summary>Kept only: OAuth needs no user name.</summary>
        Public Property User As String = ""
        ''' <summary>Seconds; 0 waits without limit.</summary>
        Public Property Timeout As Integer = 60
        Public Property ReportFilter As New CalReportFilter

        Public Property EventType As CaldavsEventTypes = CaldavsEventTypes.vtEvent
        Public Property UID As String = ""
        Public Property StartDate As String = ""
        Public Property EndDate As String = ""
        Public Property Summary As String = ""
        Public Property Description As String = ""
        Public Property Location As String = ""
        Public Property Transparency As String = ""
        Public Property Classification As String = ""
        Public Property Sequence As Integer = 0
        Public Property Status As String = ""
        Public Property Created As String = ""
        Public Property LastModified As String = ""
        Public Property Alarms As New List(Of CalAlarm)
        Public Property Recurrence As New CalRecurrence

        ' Calendar being composed through Config("StartCalendar"|"BuildEvent"|"EndCalendar").
        Private msbCalendar As StringBuilder
        ' The VEVENTs GetCalendarEvent read besides the master (the series' moved occurrences); a put gives them back.
        Private moOtherEvents As New List(Of List(Of String()))

        ''' <summary>
        ''' "StartCalendar" begins a calendar, "BuildEvent" adds a VEVENT made from the current
        ''' properties, "EndCalendar" closes it; the next PutCalendarEvent sends that calendar.
        ''' </summary>
        Public Function Config(configurationString As String) As String
            Select Case configurationString.Trim().ToLower()
                Case "startcalendar"
                    msbCalendar = New StringBuilder(CALENDAR_BEGIN)
                Case "buildevent"
                    msbCalendar.Append(BuildEvent())
                Case "endcalendar"
                    msbCalendar.Append(OtherEvents() & "END:VCALENDAR" & vbCrLf)
            End Select
            Return ""
        End Function

        ''' <summary>Sends a calendar-query REPORT built from ReportFilter and raises OnEventDetails per VEVENT.</summary>
        Public Sub GetCalendarReport(resourceURI As String)
            Dim filter As String = ReportFilter.CustomFilter
            If filter.Length = 0 Then
                Dim inner As String = ""
                If ReportFilter.StartDate.Length > 0 Or ReportFilter.EndDate.Length > 0 Then
                    inner &= "<C:time-range"
                    If ReportFilter.StartDate.Length > 0 Then inner &= " start=""" & ReportFilter.StartDate & """"
                    If ReportFilter.EndDate.Length > 0 Then inner &= " end=""" & ReportFilter.EndDate & """"
                    inner &= "/>"
                End If
                If ReportFilter.Property.Length > 0 Then inner &= "<C:prop-filter name=""" & System.Security.SecurityElement.Escape(ReportFilter.Property) & """/>"
                filter = "<C:filter><C:comp-filter name=""VCALENDAR""><C:comp-filter name=""VEVENT"">" & inner & "</C:comp-filter></C:comp-filter></C:filter>"
            End If
            Dim body As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<C:calendar-query xmlns:D=""DAV:"" xmlns:C=""" & CALDAV_NS & """>" &
                "<D:prop><D:getetag/>" & If(ReportFilter.ReturnCalendarData, "<C:calendar-data/>", "") & "</D:prop>" &
                filter & "</C:calendar-query>"
            Dim doc As New XmlDocument
            doc.LoadXml(Send("REPORT", resourceURI, body, "application/xml; charset=utf-8", "1"))
            For Each node As XmlNode In doc.GetElementsByTagName("calendar-data", CALDAV_NS)
                For Each vevent As List(Of String()) In ReadEvents(node.InnerText)
                    LoadEvent(vevent)
                    RaiseEvent OnEventDetails(Me, New CaldavsEventDetailsEventArgs)
                Next
            Next
        End Sub

        ''' <summary>GETs one resource and loads its master VEVENT (the first without RECURRENCE-ID); the others are kept.</summary>
        Public Sub GetCalendarEvent(resourceURI As String)
            Dim events As List(Of List(Of String())) = ReadEvents(Send("GET", resourceURI, Nothing, Nothing, Nothing))
            Dim master As List(Of String()) = events.FirstOrDefault(Function(ev) Not ev.Any(Function(p) p(0) = "RECURRENCE-ID"))
            If master Is Nothing Then master = events.FirstOrDefault()
            If master Is Nothing Then Throw New IPWorksSSLException("No VEVENT in " & resourceURI)
            LoadEvent(master)
            moOtherEvents = events.Where(Function(ev) ev IsNot master).ToList()
        End Sub

        ''' <summary>
        ''' PUTs the composed calendar, or else a calendar of one VEVENT made from the properties; either way with the
        ''' other VEVENTs GetCalendarEvent read.
        ''' </summary>
        Public Sub PutCalendarEvent(resourceURI As String)
            Dim ics As String
            If msbCalendar IsNot Nothing Then
                ics = msbCalendar.ToString()
                msbCalendar = Nothing
            Else
                ics = CALENDAR_BEGIN & BuildEvent() & OtherEvents() & "END:VCALENDAR" & vbCrLf
            End If
            Send("PUT", resourceURI, ics, "text/calendar; charset=utf-8", Nothing)
        End Sub

        ''' <summary>Failures come back as IPWorksSSLException("HTTP protocol error. 404 Not Found.").</summary>
        Private Function Send(method As String, url As String, body As String, contentType As String, depth As String) As String
            Try
                Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
                request.Method = method
                request.Timeout = If(Timeout > 0, Timeout * 1000, System.Threading.Timeout.Infinite)
                If Authorization.Length > 0 Then request.Headers("Authorization") = "Bearer " & Authorization
                If depth IsNot Nothing Then request.Headers("Depth") = depth
                If body IsNot Nothing Then
                    request.ContentType = contentType
                    Dim data() As Byte = Encoding.UTF8.GetBytes(body)
                    Using s As Stream = request.GetRequestStream()
                        s.Write(data, 0, data.Length)
                    End Using
                End If
                Using response As WebResponse = request.GetResponse()
                    Using sr As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                        Return sr.ReadToEnd()
                    End Using
                End Using
            Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
                Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Throw New IPWorksSSLException("HTTP protocol error. " & CInt(response.StatusCode) & " " & response.StatusDescription & ".")
            Catch ex As WebException
                Throw New IPWorksSSLException(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Splits iCalendar text into its VEVENTs, each a list of {NAME, PARAMS, VALUE}; the lines
        ''' of a VALARM inside come as {"BEGIN", "", "VALARM"} ... {"END", "", "VALARM"}.
        ''' </summary>
        Private Shared Function ReadEvents(ics As String) As List(Of List(Of String()))
            Dim events As New List(Of List(Of String()))
            Dim current As List(Of String()) = Nothing
            Dim unfolded As String = ics.Replace(vbCrLf, vbLf).Replace(vbLf & " ", "").Replace(vbLf & vbTab, "")
            For Each line As String In unfolded.Split(ChrW(10))
                If line.Trim().Length = 0 Then Continue For
                ' The value starts at the first colon that is not inside a quoted parameter.
                Dim colon As Integer = -1
                Dim quoted As Boolean = False
                For i As Integer = 0 To line.Length - 1
                    If line(i) = """"c Then quoted = Not quoted
                    If line(i) = ":"c AndAlso Not quoted Then colon = i : Exit For
                Next
                If colon < 0 Then Continue For
                Dim head As String = line.Substring(0, colon)
                Dim semi As Integer = head.IndexOf(";"c)
                Dim prop() As String = {If(semi < 0, head, head.Substring(0, semi)).ToUpper(), If(semi < 0, "", head.Substring(semi + 1)), line.Substring(colon + 1)}
                If prop(0) = "BEGIN" AndAlso prop(2).ToUpper() = "VEVENT" Then
                    current = New List(Of String())
                    events.Add(current)
                ElseIf prop(0) = "END" AndAlso prop(2).ToUpper() = "VEVENT" Then
                    current = Nothing
                ElseIf current IsNot Nothing Then
                    current.Add(prop)
                End If
            Next
            Return events
        End Function

        Private Sub LoadEvent(vevent As List(Of String()))
            UID = "" : StartDate = "" : EndDate = "" : Summary = "" : Description = "" : Location = ""
            Transparency = "" : Classification = "" : Sequence = 0 : Status = "" : Created = "" : LastModified = ""
            Alarms = New List(Of CalAlarm)
            Recurrence = New CalRecurrence
            Dim alarm As CalAlarm = Nothing
            For Each p As String() In vevent
                If alarm IsNot Nothing Then
                    Select Case p(0)
                        Case "END" : Alarms.Add(alarm) : alarm = Nothing
                        Case "ACTION" : alarm.Action = If(p(2).ToUpper() = "AUDIO", Actions.aAudio, If(p(2).ToUpper() = "EMAIL", Actions.aEmail, Actions.aDisplay))
                        Case "TRIGGER" : alarm.Trigger = p(2)
                        Case "DESCRIPTION" : alarm.Message = p(2)
                    End Select
                    Continue For
                End If
                Select Case p(0)
                    Case "BEGIN" : If p(2).ToUpper() = "VALARM" Then alarm = New CalAlarm
                    Case "UID" : UID = p(2)
                    Case "DTSTART" : StartDate = p(2)
                    Case "DTEND" : EndDate = p(2)
                    Case "SUMMARY" : Summary = p(2)
                    Case "DESCRIPTION" : Description = p(2)
                    Case "LOCATION" : Location = p(2)
                    Case "TRANSP" : Transparency = p(2)
                    Case "CLASS" : Classification = p(2)
                    Case "SEQUENCE" : Sequence = CInt(Val(p(2)))
                    Case "STATUS" : Status = p(2)
                    Case "CREATED" : Created = p(2)
                    Case "LAST-MODIFIED" : LastModified = p(2)
                    Case "RRULE" : Recurrence.Rule = p(2)
                    Case "RECURRENCE-ID" : Recurrence.RecurrenceId = p(2)
                    Case "EXDATE" : Recurrence.ExceptionDates &= If(Recurrence.ExceptionDates.Length > 0, ",", "") & p(2)
                End Select
            Next
        End Sub

        ''' <summary>The other VEVENTs GetCalendarEvent read, less one the occurrence built now replaces (same RECURRENCE-ID).</summary>
        Private Function OtherEvents() As String
            Dim sb As New StringBuilder
            For Each ev In moOtherEvents.Where(Function(o) Not o.Any(Function(p) p(0) = "RECURRENCE-ID" AndAlso p(2) = Recurrence.RecurrenceId))
                sb.Append("BEGIN:VEVENT" & vbCrLf)
                For Each p In ev
                    sb.Append(p(0) & If(p(1).Length > 0, ";" & p(1), "") & ":" & p(2) & vbCrLf)
                Next
                sb.Append("END:VEVENT" & vbCrLf)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>A VEVENT from the properties. Date-only values (8 characters) get VALUE=DATE.</summary>
        Private Function BuildEvent() As String
            Dim sNow As String = Date.UtcNow.ToString("yyyyMMdd\THHmmss\Z")
            Dim sb As New StringBuilder("BEGIN:VEVENT" & vbCrLf)
            Dim add = Sub(name As String, value As String)
                          If value.Length > 0 Then sb.Append(name & ":" & value & vbCrLf)
                      End Sub
            Dim addDate = Sub(name As String, value As String)
                              add(If(value.Length = 8, name & ";VALUE=DATE", name), value)
                          End Sub
            add("UID", UID)
            add("DTSTAMP", sNow)
            add("CREATED", If(Created.Length > 0, Created, sNow))
            add("LAST-MODIFIED", sNow)
            addDate("DTSTART", StartDate)
            addDate("DTEND", EndDate)
            addDate("RECURRENCE-ID", Recurrence.RecurrenceId)
            add("RRULE", Recurrence.Rule.TrimEnd(";"c))
            ' Exception dates only go with a rule: an occurrence built with its rule cleared leaves them out.
            If Recurrence.Rule.Length > 0 Then
                For Each exDate As String In Recurrence.ExceptionDates.Split(","c)
                    addDate("EXDATE", exDate)
                Next
            End If
            add("SUMMARY", Summary)
            add("DESCRIPTION", Description)
            add("LOCATION", Location)
            add("TRANSP", Transparency)
            add("CLASS", Classification)
            add("STATUS", Status)
            add("SEQUENCE", Sequence.ToString())
            For Each alarm As CalAlarm In Alarms
                sb.Append("BEGIN:VALARM" & vbCrLf)
                add("ACTION", alarm.Action.ToString().Substring(1).ToUpper())
                If alarm.Trigger.StartsWith("-") Or alarm.Trigger.StartsWith("+") Or alarm.Trigger.StartsWith("P") Then
                    add("TRIGGER", alarm.Trigger)
                Else
                    add("TRIGGER;VALUE=DATE-TIME", alarm.Trigger)
                End If
                add("DESCRIPTION", alarm.Message)
                If alarm.Action = Actions.aEmail Then add("SUMMARY", alarm.Message)
                sb.Append("END:VALARM" & vbCrLf)
            Next
            sb.Append("END:VEVENT" & vbCrLf)
            Return sb.ToString()
        End Function
    End Class
End Namespace

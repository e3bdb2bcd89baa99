Namespace Support
''' <summary>
''' The Windows time zones by their Windows index (the TimeZoneIndex the database keeps, e.g. 35
''' for Eastern). The list below is data: index | Windows standard name | display name | the
''' system (IANA) zone whose rules give the offsets. There is no Windows registry here, so each
''' zone's standard offset and yearly daylight rule are read from the system zone's changes in the
''' current year. Built once per program run.
''' </summary>
Public Class TimeZones
    ''' <summary>
    ''' Each line holds four fields split on "|". BuildZone reads field 0 with CInt as the index, so
    ''' a line that is not numeric there is skipped by GetTimeZones' Catch. Field 1 is the standard
    ''' name, from which the daylight name is also made; field 2 is the display name; field 3 is the
    ''' id passed to FindSystemTimeZoneById. The indexes have gaps. This order is the order
    ''' GetTimeZones returns, so GetTimeZone gives the earlier line for a repeated index.
    ''' </summary>
    Private Shared ReadOnly masZones As String() = { _
        "0|Dateline Standard Time|(GMT-12:00) International Date Line West|Etc/GMT+12", _
        "1|Samoa Standard Time|(GMT-11:00) Midway Island, Samoa|Pacific/Pago_Pago", _
        "2|Hawaiian Standard Time|(GMT-10:00) Hawaii|Pacific/Honolulu", _
        "3|Alaskan Standard Time|(GMT-09:00) Alaska|America/Anchorage", _
        "4|Pacific Standard Time|(GMT-08:00) Pacific Time (US & Canada); Tijuana|America/Los_Angeles", _
        "10|Mountain Standard Time|(GMT-07:00) Mountain Time (US & Canada)|America/Denver", _
        "13|Mexico Standard Time 2|(GMT-07:00) Chihuahua, La Paz, Mazatlan|America/Mazatlan", _
        "15|US Mountain Standard Time|(GMT-07:00) Arizona|America/Phoenix", _
        "20|Central Standard Time|(GMT-06:00) Central Time (US & Canada)|America/Chicago", _
        "25|Canada Central Standard Time|(GMT-06:00) Saskatchewan|America/Regina", _
        "30|Mexico Standard Time|(GMT-06:00) Guadalajara, Mexico City, Monterrey|America/Mexico_City", _
        "33|Central America Standard Time|(GMT-06:00) Central America|America/Guatemala", _
        "35|Eastern Standard Time|(GMT-05:00) Eastern Time (US & Canada)|America/New_York", _
        "40|US Eastern Standard Time|(GMT-05:00) Indiana (East)|America/Indiana/Indianapolis", _
        "45|SA Pacific Standard Time|(GMT-05:00) Bogota, Lima, Quito|America/Bogota", _
        "50|Atlantic Standard Time|(GMT-04:00) Atlantic Time (Canada)|America/Halifax", _
        "55|SA Western Standard Time|(GMT-04:00) Caracas, La Paz|America/La_Paz", _
        "56|Pacific SA Standard Time|(GMT-04:00) Santiago|America/Santiago", _
        "60|Newfoundland Standard Time|(GMT-03:30) Newfoundland|America/St_Johns", _
        "65|E. South America Standard Time|(GMT-03:00) Brasilia|America/Sao_Paulo", _
        "70|SA Eastern Standard Time|(GMT-03:00) Buenos Aires, Georgetown|America/Argentina/Buenos_Aires", _
        "73|Greenland Standard Time|(GMT-03:00) Greenland|America/Nuuk", _
        "75|Mid-Atlantic Standard Time|(GMT-02:00) Mid-Atlantic|Atlantic/South_Georgia", _
        "80|Azores Standard Time|(GMT-01:00) Azores|Atlantic/Azores", _
        "83|Cape Verde Standard Time|(GMT-01:00) Cape Verde Is.|Atlantic/Cape_Verde", _
        "85|GMT Standard Time|(GMT) Greenwich Mean Time : Dublin, Edinburgh, Lisbon, London|Europe/London", _
        "90|Greenwich Standard Time|(GMT) Casablanca, Monrovia|Atlantic/Reykjavik", _
        "95|Central Europe Standard Time|(GMT+01:00) Belgrade, Bratislava, Budapest, Ljubljana, Prague|Europe/Budapest", _
        "100|Central European Standard Time|(GMT+01:00) Sarajevo, Skopje, Warsaw, Zagreb|Europe/Warsaw", _
        "105|Romance Standard Time|(GMT+01:00) Brussels, Copenhagen, Madrid, Paris|Europe/Paris", _
        "110|W. Europe Standard Time|(GMT+01:00) Amsterdam, Berlin, Bern, Rome, Stockholm, Vienna|Europe/Berlin", _
        "113|W. Central Africa Standard Time|(GMT+01:00) West Central Africa|Africa/Lagos", _
        "115|E. Europe Standard Time|(GMT+02:00) Bucharest|Europe/Bucharest", _
        "120|Egypt Standard Time|(GMT+02:00) Cairo|Africa/Cairo", _
        "125|FLE Standard Time|(GMT+02:00) Helsinki, Kyiv, Riga, Sofia, Tallinn, Vilnius|Europe/Helsinki", _
        "130|GTB Standard Time|(GMT+02:00) Athens, Istanbul, Minsk|Europe/Athens", _
        "135|Israel Standard Time|(GMT+02:00) Jerusalem|Asia/Jerusalem", _
        "140|South Africa Standard Time|(GMT+02:00) Harare, Pretoria|Africa/Johannesburg", _
        "145|Russian Standard Time|(GMT+03:00) Moscow, St. Petersburg, Volgograd|Europe/Moscow", _
        "150|Arab Standard Time|(GMT+03:00) Kuwait, Riyadh|Asia/Riyadh", _
        "155|E. Africa Standard Time|(GMT+03:00) Nairobi|Africa/Nairobi", _
        "158|Arabic Standard Time|(GMT+03:00) Baghdad|Asia/Baghdad", _
        "160|Iran Standard Time|(GMT+03:30) Tehran|Asia/Tehran", _
        "165|Arabian Standard Time|(GMT+04:00) Abu Dhabi, Muscat|Asia/Dubai", _
        "170|Caucasus Standard Time|(GMT+04:00) Baku, Tbilisi, Yerevan|Asia/Yerevan", _
        "175|Afghanistan Standard Time|(GMT+04:30) Kabul|Asia/Kabul", _
        "180|Ekaterinburg Standard Time|(GMT+05:00) Ekaterinburg|Asia/Yekaterinburg", _
        "185|West Asia Standard Time|(GMT+05:00) Islamabad, Karachi, Tashkent|Asia/Tashkent", _
        "190|India Standard Time|(GMT+05:30) Chennai, Kolkata, Mumbai, New Delhi|Asia/Kolkata", _
        "193|Nepal Standard Time|(GMT+05:45) Kathmandu|Asia/Kathmandu", _
        "195|Central Asia Standard Time|(GMT+06:00) Astana, Dhaka|Asia/Dhaka", _
        "200|Sri Lanka Standard Time|(GMT+06:00) Sri Jayawardenepura|Asia/Colombo", _
        "201|N. Central Asia Standard Time|(GMT+06:00) Almaty, Novosibirsk|Asia/Novosibirsk", _
        "203|Myanmar Standard Time|(GMT+06:30) Yangon (Rangoon)|Asia/Yangon", _
        "205|SE Asia Standard Time|(GMT+07:00) Bangkok, Hanoi, Jakarta|Asia/Bangkok", _
        "207|North Asia Standard Time|(GMT+07:00) Krasnoyarsk|Asia/Krasnoyarsk", _
        "210|China Standard Time|(GMT+08:00) Beijing, Chongqing, Hong Kong, Urumqi|Asia/Shanghai", _
        "215|Singapore Standard Time|(GMT+08:00) Kuala Lumpur, Singapore|Asia/Singapore", _
        "220|Taipei Standard Time|(GMT+08:00) Taipei|Asia/Taipei", _
        "225|W. Australia Standard Time|(GMT+08:00) Perth|Australia/Perth", _
        "227|North Asia East Standard Time|(GMT+08:00) Irkutsk, Ulaan Bataar|Asia/Irkutsk", _
        "230|Korea Standard Time|(GMT+09:00) Seoul|Asia/Seoul", _
        "235|Tokyo Standard Time|(GMT+09:00) Osaka, Sapporo, Tokyo|Asia/Tokyo", _
        "240|Yakutsk Standard Time|(GMT+09:00) Yakutsk|Asia/Yakutsk", _
        "245|AUS Central Standard Time|(GMT+09:30) Darwin|Australia/Darwin", _
        "250|Cen. Australia Standard Time|(GMT+09:30) Adelaide|Australia/Adelaide", _
        "255|AUS Eastern Standard Time|(GMT+10:00) Canberra, Melbourne, Sydney|Australia/Sydney", _
        "260|E. Australia Standard Time|(GMT+10:00) Brisbane|Australia/Brisbane", _
        "265|Tasmania Standard Time|(GMT+10:00) Hobart|Australia/Hobart", _
        "270|Vladivostok Standard Time|(GMT+10:00) Vladivostok|Asia/Vladivostok", _
        "275|West Pacific Standard Time|(GMT+10:00) Guam, Port Moresby|Pacific/Port_Moresby", _
        "280|Central Pacific Standard Time|(GMT+11:00) Magadan, Solomon Is., New Caledonia|Pacific/Guadalcanal", _
        "285|Fiji Standard Time|(GMT+12:00) Fiji, Kamchatka, Marshall Is.|Pacific/Fiji", _
        "290|New Zealand Standard Time|(GMT+12:00) Auckland, Wellington|Pacific/Auckland", _
        "300|Tonga Standard Time|(GMT+13:00) Nuku'alofa|Pacific/Tongatapu"}

    ''' <summary>
    ''' Nothing until the first GetTimeZones call; from then on, every caller is handed this same
    ''' array. The rules in it come from the year in which it was built and are never rebuilt,
    ''' however long the program runs.
    ''' </summary>
    Private Shared matzs As Win32TimeZone()
    ''' <summary>
    ''' Guards the one-time build of matzs; it is private and only GetTimeZones locks it.
    ''' </summary>
    Private Shared ReadOnly moLock As New Object

    ''' <summary>
    ''' All zones of the list, in its order. A system zone this machine lacks leaves its entry out.
    ''' </summary>
    Public Shared Function GetTimeZones() As Win32TimeZone()
        ' The Nothing check and the build share one lock, so two first callers cannot both build.
        ' Later calls take the lock only long enough to read matzs.
        SyncLock moLock
            If matzs Is Nothing Then
                ' Collects only the zones that built; a failed line adds nothing, so positions in
                ' the result do not follow positions in masZones.
                Dim alZones As New ArrayList
                For Each sLine As String In masZones
                    Try
                        ' The current UTC year chooses whose transitions become each zone's yearly
                        ' rule.
                        alZones.Add(BuildZone(sLine.Split("|"c), Date.UtcNow.Year))
                    Catch ex As Exception
                        ' Catches an unknown system zone id, a non-numeric index, or any other
                        ' failure in BuildZone. The line is logged with the exception message and
                        ' left out, so the list goes on without it.
                        LogMessage("TimeZones: zone " & sLine & " skipped: " & ex.Message, "MessagesCommon.txt", True)
                    End Try
                Next
                ' An empty list gives an empty array, not Nothing, so a build in which every zone
                ' failed is kept and not tried again.
                matzs = CType(alZones.ToArray(GetType(Win32TimeZone)), Win32TimeZone())
            End If
            ' Returning from inside the SyncLock still releases the lock.
            Return matzs
        End SyncLock
    End Function

    ''' <summary>
    ''' The zone with this Windows index, or Nothing when the list has none.
    ''' </summary>
    Public Shared Function GetTimeZone(ByVal index As Integer) As Win32TimeZone
        ' A linear scan over the list; the first call here may trigger the whole build, and the
        ' first zone with a matching Index wins.
        For Each oZone As Win32TimeZone In GetTimeZones()
            If oZone.Index = index Then Return oZone
        Next
        ' Reached for an index that is not in the list and for one whose line was skipped, so
        ' callers must allow for Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks lYear a day at a time in UTC; where the system zone's offset changes, the change is
    ''' found to the quarter hour and kept as a rule (month, weekday, week of month, wall-clock time
    ''' before the change). A rise is the start of daylight time, a fall its end. A zone with no
    ''' rise and fall in the year has no daylight time.
    ''' </summary>
    Private Shared Function BuildZone(ByVal asZone As String(), ByVal lYear As Integer) As Win32TimeZone
        ' Throws when this machine has no zone with that id; the exception goes to GetTimeZones,
        ' which drops the line.
        Dim tzi As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(asZone(3))
        ' The walk steps through UTC days, starting at midnight UTC on 1 January, not through
        ' local days.
        Dim dteDay As New Date(lYear, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        ' tsPrev is always the offset in force before the next change still to be found.
        ' tsStandard starts as the 1 January offset and keeps it when the year has no change.
        ' tsDelta stays zero until a rise is seen.
        Dim tsPrev As TimeSpan = tzi.GetUtcOffset(dteDay)
        Dim tsStandard As TimeSpan = tsPrev, tsDelta As TimeSpan
        ' Each stays Nothing until a rise or a fall is found; both must be set for the zone to get
        ' daylight time.
        Dim oStart As DaylightTimeChange = Nothing, oEnd As DaylightTimeChange = Nothing
        ' Runs once per UTC day of lYear. The last pass compares 31 December 00:00 with 1 January
        ' of the next year, so a change on the last day is still caught.
        Do While dteDay.Year = lYear
            Dim tsNext As TimeSpan = tzi.GetUtcOffset(dteDay.AddDays(1))
            ' A change lies in the 24 hours after dteDay only when the offset one day later
            ' differs from tsPrev.
            If tsNext <> tsPrev Then
                Dim dteAt As Date = dteDay
                ' Steps in quarter hours from dteDay to the first instant at which the offset is
                ' no longer tsPrev. The loop stops at dteDay plus one day at the latest, because
                ' the offset there is known to differ.
                Do While tzi.GetUtcOffset(dteAt) = tsPrev
                    dteAt = dteAt.AddMinutes(15)
                Loop
                ' Adding the old offset turns the UTC instant into the wall-clock time on the old
                ' clock, which is how DaylightTimeChange expects a change. For example, 2026-03-08
                ' 07:00 UTC with tsPrev -5h gives 02:00 on 8 March.
                Dim dteWall As Date = dteAt.Add(tsPrev)
                ' Week 5 is the last such weekday of the month.
                Dim lWeek As Integer = (dteWall.Day - 1) \ 7 + 1
                ' When no later same weekday fits in the month, this is the last one and is kept
                ' as week 5, so GetDate finds the last such weekday in other years too. For
                ' example, 25 March gives week 4 here, but 25+7 > 31 turns it into 5.
                If dteWall.Day + 7 > Date.DaysInMonth(dteWall.Year, dteWall.Month) Then lWeek = 5
                Dim oChange As New DaylightTimeChange(dteWall.Month, dteWall.DayOfWeek, lWeek, dteWall.TimeOfDay)
                ' A rise in offset marks the start of daylight time, with the standard offset
                ' taken before it. A fall marks the end, with the standard offset taken after it.
                ' When both appear, the later one sets tsStandard last.
                If tsNext > tsPrev Then
                    oStart = oChange
                    tsStandard = tsPrev
                    tsDelta = tsNext - tsPrev
                Else
                    oEnd = oChange
                    tsStandard = tsNext
                End If
                ' Later days are compared against the new offset. At the end of the loop, tsPrev
                ' is the offset in force at the end of the year.
                tsPrev = tsNext
            End If
            ' The next day; the loop ends when the year rolls over.
            dteDay = dteDay.AddDays(1)
        Loop
        ' Throws for a non-numeric field 0, which skips the line.
        Dim lIndex As Integer = CInt(asZone(0))
        ' A lone rise or a lone fall, such as a one-time change of offset, counts as no daylight
        ' time.
        If oStart Is Nothing Or oEnd Is Nothing Then
            ' Built with the year-end offset, so a zone whose offset changed once in the year
            ' takes the offset after the change. Field 1 is passed as both name and abbreviation.
            Return New Win32TimeZone(lIndex, asZone(2), tsPrev, asZone(1), asZone(1))
        End If
        ' The daylight name replaces every case-sensitive "Standard" in field 1, e.g. "Eastern
        ' Standard Time" becomes "Eastern Daylight Time". A name without "Standard" stays
        ' unchanged.
        Return New Win32TimeZone(lIndex, asZone(2), tsStandard, asZone(1), asZone(1), tsDelta, _
                                 asZone(1).Replace("Standard", "Daylight"), asZone(1).Replace("Standard", "Daylight"), oStart, oEnd)
    End Function
End Class
End Namespace

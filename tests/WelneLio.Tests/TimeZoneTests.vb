''' <summary>
''' The zones by Windows index as the jobs convert through them with Utilities.ToUTCTime/ToLocalTime: the
''' daylight-saving changes of a northern and a southern zone, and a zone without daylight time.
''' </summary>
Public Class TimeZoneTests
    <Fact>
    Public Sub ConvertsAtDaylightChangesNorthAndSouth()
        Dim tzs As New Hashtable
        For Each oZone As Win32TimeZone In TimeZones.GetTimeZones()
            If Not tzs.ContainsKey(oZone.Index) Then tzs.Add(oZone.Index, oZone)
        Next
        Dim u As New Utilities

        ' Eastern (35): 2026 daylight time runs from 8 March 02:00 EST to 1 November 02:00 EDT
        Assert.Equal(#3/8/2026 1:59:00 AM#, u.ToLocalTime(#3/8/2026 6:59:00 AM#, 35, tzs))
        Assert.Equal(#3/8/2026 3:00:00 AM#, u.ToLocalTime(#3/8/2026 7:00:00 AM#, 35, tzs))
        Assert.Equal(#11/1/2026 1:30:00 AM#, u.ToLocalTime(#11/1/2026 5:30:00 AM#, 35, tzs))
        Assert.Equal(#11/1/2026 1:30:00 AM#, u.ToLocalTime(#11/1/2026 6:30:00 AM#, 35, tzs))
        Assert.Equal(#7/1/2026 1:00:00 PM#, u.ToUTCTime(#7/1/2026 9:00:00 AM#, 35, tzs))
        Assert.Equal(#12/1/2026 2:00:00 PM#, u.ToUTCTime(#12/1/2026 9:00:00 AM#, 35, tzs))

        ' Sydney (255): daylight time from October to April, across the new year
        Assert.Equal(#1/14/2026 10:00:00 PM#, u.ToUTCTime(#1/15/2026 9:00:00 AM#, 255, tzs))
        Assert.Equal(#7/14/2026 11:00:00 PM#, u.ToUTCTime(#7/15/2026 9:00:00 AM#, 255, tzs))
        Assert.Equal(#1/1/2027 1:00:00 AM#, u.ToLocalTime(#12/31/2026 2:00:00 PM#, 255, tzs))

        ' Arizona (15): no daylight time
        Assert.Equal(#7/1/2026 4:00:00 PM#, u.ToUTCTime(#7/1/2026 9:00:00 AM#, 15, tzs))
    End Sub
End Class

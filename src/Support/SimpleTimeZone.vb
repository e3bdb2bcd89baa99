Namespace Support
''' <summary>
''' A time zone with one standard offset and, optionally, one yearly daylight-saving rule given by
''' two DaylightTimeChange values. "Local" times are wall-clock times in this zone, not in the
''' machine's zone; results carry DateTimeKind.Unspecified. DaylightOffset is the whole UTC offset
''' while daylight time is in force (standard offset plus the delta), e.g. -4h for Eastern.
''' </summary>
<Serializable()> _
Public Class SimpleTimeZone
    Inherits TimeZone

    Private mtsStandardOffset As TimeSpan
    Private msStandardName As String
    Private mtsDaylightDelta As TimeSpan
    Private msDaylightName As String
    Private moDaylightStart As DaylightTimeChange
    Private moDaylightEnd As DaylightTimeChange

    ''' <summary>
    ''' For zones without daylight saving time. The abbreviation is taken for Win32TimeZone's call
    ''' and not kept: nothing reads it.
    ''' </summary>
    Public Sub New(ByVal standardOffset As TimeSpan, ByVal standardName As String, ByVal standardAbbreviation As String)
        mtsStandardOffset = standardOffset
        msStandardName = standardName
        msDaylightName = standardName
    End Sub

    ''' <summary>
    ''' Daylight time runs from daylightTimeChangeStart (a wall-clock time in standard time) to
    ''' daylightTimeChangeEnd (a wall-clock time in daylight time) every year. The start may fall
    ''' after the end in the year (southern hemisphere).
    ''' </summary>
    Public Sub New(ByVal standardOffset As TimeSpan, ByVal standardName As String, ByVal standardAbbreviation As String, _
                   ByVal daylightDelta As TimeSpan, ByVal daylightName As String, ByVal daylightAbbreviation As String, _
                   ByVal daylightTimeChangeStart As DaylightTimeChange, ByVal daylightTimeChangeEnd As DaylightTimeChange)
        Me.New(standardOffset, standardName, standardAbbreviation)
        mtsDaylightDelta = daylightDelta
        msDaylightName = daylightName
        moDaylightStart = daylightTimeChangeStart
        moDaylightEnd = daylightTimeChangeEnd
    End Sub

    Public Overrides ReadOnly Property StandardName() As String
        Get
            Return msStandardName
        End Get
    End Property

    Public Overrides ReadOnly Property DaylightName() As String
        Get
            Return msDaylightName
        End Get
    End Property

    Public ReadOnly Property StandardOffset() As TimeSpan
        Get
            Return mtsStandardOffset
        End Get
    End Property

    Public ReadOnly Property DaylightOffset() As TimeSpan
        Get
            Return mtsStandardOffset + mtsDaylightDelta
        End Get
    End Property

    ''' <summary>
    ''' The year's change times as local wall-clock times; a zone without daylight time gives
    ''' Date.MinValue for both and a zero delta.
    ''' </summary>
    Public Overrides Function GetDaylightChanges(ByVal year As Integer) As System.Globalization.DaylightTime
        If moDaylightStart Is Nothing Then Return New System.Globalization.DaylightTime(Date.MinValue, Date.MinValue, TimeSpan.Zero)
        Return New System.Globalization.DaylightTime(moDaylightStart.GetDate(year), moDaylightEnd.GetDate(year), mtsDaylightDelta)
    End Function

    ''' <summary>
    ''' time is a wall-clock time in this zone. The start is inclusive and the end exclusive: with
    ''' the US rule 02:00 on the change day in March is daylight time, and 01:30 on the change day in
    ''' November (which happens twice) counts as daylight time.
    ''' </summary>
    Public Overrides Function IsDaylightSavingTime(ByVal time As Date) As Boolean
        If moDaylightStart Is Nothing Then Return False
        Return IsInDaylight(time, moDaylightStart.GetDate(time.Year), moDaylightEnd.GetDate(time.Year))
    End Function

    Public Overrides Function GetUtcOffset(ByVal time As Date) As TimeSpan
        If IsDaylightSavingTime(time) Then Return DaylightOffset
        Return mtsStandardOffset
    End Function

    ''' <summary>
    ''' UTC to this zone. A time of kind Local is the machine's time and is first made UTC.
    ''' </summary>
    Public Overrides Function ToLocalTime(ByVal time As Date) As Date
        If time.Kind = DateTimeKind.Local Then time = time.ToUniversalTime()
        Dim dteUtc As Date = Date.SpecifyKind(time, DateTimeKind.Unspecified)
        If moDaylightStart Is Nothing Then Return dteUtc.Add(mtsStandardOffset)
        ' The change times are wall-clock times: the start in standard time, the end in daylight time.
        Dim lYear As Integer = dteUtc.Add(mtsStandardOffset).Year
        Dim dteStartUtc As Date = moDaylightStart.GetDate(lYear).Subtract(mtsStandardOffset)
        Dim dteEndUtc As Date = moDaylightEnd.GetDate(lYear).Subtract(DaylightOffset)
        If IsInDaylight(dteUtc, dteStartUtc, dteEndUtc) Then Return dteUtc.Add(DaylightOffset)
        Return dteUtc.Add(mtsStandardOffset)
    End Function

    ''' <summary>
    ''' This zone to UTC, deciding daylight time from the wall-clock time itself. A time of kind Utc
    ''' is returned as it is.
    ''' </summary>
    Public Overrides Function ToUniversalTime(ByVal time As Date) As Date
        If time.Kind = DateTimeKind.Utc Then Return time
        Return ToUniversalTime(time, IsDaylightSavingTime(time))
    End Function

    ''' <summary>
    ''' This zone to UTC with the caller's daylight flag: 09:00 with isDaylight True in Eastern gives
    ''' 13:00.
    ''' </summary>
    Public Overloads Function ToUniversalTime(ByVal time As Date, ByVal isDaylight As Boolean) As Date
        If isDaylight Then Return Date.SpecifyKind(time.Subtract(DaylightOffset), DateTimeKind.Unspecified)
        Return Date.SpecifyKind(time.Subtract(mtsStandardOffset), DateTimeKind.Unspecified)
    End Function

    ''' <summary>
    ''' The daylight name when daylight time is in force at the wall-clock time, else the standard name.
    ''' </summary>
    Public Function GetNameLocalTime(ByVal time As Date) As String
        If IsDaylightSavingTime(time) Then Return msDaylightName
        Return msStandardName
    End Function

    Private Shared Function IsInDaylight(ByVal time As Date, ByVal dteStart As Date, ByVal dteEnd As Date) As Boolean
        If dteStart < dteEnd Then Return time >= dteStart And time < dteEnd
        Return time >= dteStart Or time < dteEnd
    End Function
End Class

''' <summary>
''' A yearly change of clock: the week-th dayOfWeek of month (week 5 means the last one) at
''' timeOfDay, e.g. month 3, Sunday, week 2, 02:00 for the US start of daylight time.
''' </summary>
<Serializable()> _
Public Class DaylightTimeChange
    Private mlMonth As Integer
    Private mlDayOfWeek As DayOfWeek
    Private mlWeek As Integer
    Private mtsTimeOfDay As TimeSpan

    Public Sub New(ByVal month As Integer, ByVal dayOfWeek As DayOfWeek, ByVal week As Integer, ByVal timeOfDay As TimeSpan)
        mlMonth = month
        mlDayOfWeek = dayOfWeek
        mlWeek = week
        mtsTimeOfDay = timeOfDay
    End Sub

    ''' <summary>
    ''' The change's wall-clock date and time in year, e.g. 2026-03-08 02:00 for the US start.
    ''' </summary>
    Friend Function GetDate(ByVal year As Integer) As Date
        Dim dte As New Date(year, mlMonth, 1)
        dte = dte.AddDays((CInt(mlDayOfWeek) - CInt(dte.DayOfWeek) + 7) Mod 7).AddDays((mlWeek - 1) * 7)
        ' Week 5 runs past a month with only four such days; step back to the last one.
        Do While dte.Month <> mlMonth
            dte = dte.AddDays(-7)
        Loop
        Return dte.Add(mtsTimeOfDay)
    End Function
End Class
End Namespace

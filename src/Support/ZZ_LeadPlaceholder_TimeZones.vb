' TEMPORARY placeholder by the lead so the rest of the build can be checked; helper-6: delete this file
' as soon as your SimpleTimeZone / DaylightTimeChange / TimeZones exist.
Namespace Support
    Public Class SimpleTimeZone
        Inherits TimeZone
        Public Sub New(a As TimeSpan, b As String, c As String)
        End Sub
        Public Sub New(a As TimeSpan, b As String, c As String, d As TimeSpan, e As String, f As String, g As DaylightTimeChange, h As DaylightTimeChange)
        End Sub
        Public Overrides ReadOnly Property StandardName As String
        Public Overrides ReadOnly Property DaylightName As String
        Public ReadOnly Property StandardOffset As TimeSpan
        Public ReadOnly Property DaylightOffset As TimeSpan
        Public Overrides Function GetUtcOffset(t As Date) As TimeSpan
            Return TimeSpan.Zero
        End Function
        Public Overrides Function GetDaylightChanges(y As Integer) As Globalization.DaylightTime
            Return Nothing
        End Function
        Public Overloads Function ToUniversalTime(t As Date, b As Boolean) As Date
            Return t
        End Function
        Public Function GetNameLocalTime(t As Date) As String
            Return ""
        End Function
    End Class
    Public Class DaylightTimeChange
    End Class
    Public Class TimeZones
        Public Shared Function GetTimeZones() As Win32TimeZone()
            Return Nothing
        End Function
        Public Shared Function GetTimeZone(i As Integer) As Win32TimeZone
            Return Nothing
        End Function
    End Class
End Namespace

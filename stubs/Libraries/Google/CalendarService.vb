' Stand-in for Google.GData.Calendar.CalendarService (the GData client is not served). Only its
' constructor is called (src/Support/GoogleSyncEngine.vb), for a field that is never used.
Namespace Google.GData.Calendar
    Public Class CalendarService
        Public Sub New(applicationName As String)
        End Sub
    End Class
End Namespace

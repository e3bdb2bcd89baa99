' TEMPORARY placeholder by the lead so method-body errors of the whole build show; whoever writes the real
' Recurrence / SendSMTP / ConvertBase64Attachments: delete the matching class here (or this whole file).
Namespace Support
    Public Class Recurrence
        Public mdvEvents As DataView, dteStartDate As Date, dteEndDate As Date, mlTimeZoneIndex As Integer, cacheEvents As Boolean, mobileCM As Object, dtResult As DataTable
        Public Sub New(d As DAL, tzs As Hashtable)
        End Sub
        Public Sub GetEvents(r As DataRowView)
        End Sub
        Public Sub Clear()
        End Sub
    End Class
    Public Class SendSMTP
        Public Sub New(s As String)
        End Sub
        Public Sub process(c As Config)
        End Sub
    End Class
    Public Class ConvertBase64Attachments
        Public PublicSiteAddress As String, FilePath As String
        Public Sub New(a As String, b As CompanySettings, c As Config, d As Hashtable)
        End Sub
        Public Sub ConvertActivities()
        End Sub
        Public Sub ConvertUserSignatures()
        End Sub
        Public Sub ConvertDeliverableImageField()
        End Sub
    End Class
End Namespace

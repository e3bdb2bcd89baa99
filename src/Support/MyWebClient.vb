' A WebClient whose every request is given a 600000-millisecond (ten-minute) timeout before being
' used.
Imports System.Net

Namespace Support
    Public Class MyWebClient
        Inherits WebClient

        Protected Overrides Function GetWebRequest(ByVal uri As Uri) As WebRequest
            Dim w As WebRequest = MyBase.GetWebRequest(uri)
            w.Timeout = 600000
            Return w
        End Function
    End Class
End Namespace

' Stand-in for nsoftware.IPWorksSSL.Webuploads (the component is not served): a multipart/form-data
' POST of form variables and files to URL. Only what src/Support/DiaryEmails.vb uses.
Imports System.Net

Namespace nsoftware.IPWorksSSL
    Public Class Webuploads
        ''' <summary>Accepted and ignored.</summary>
        Public Property RuntimeLicense As String = ""
        ''' <summary>Sent as the value of the Authorization header.</summary>
        Public Property Authorization As String = ""
        Public Property URL As String = ""

        Private moFormVars As New List(Of KeyValuePair(Of String, String))
        Private moFileVars As New List(Of KeyValuePair(Of String, String))

        Public Sub Reset()
            Authorization = ""
            URL = ""
            moFormVars.Clear()
            moFileVars.Clear()
        End Sub

        Public Sub AddFormVar(varName As String, varValue As String)
            moFormVars.Add(New KeyValuePair(Of String, String)(varName, varValue))
        End Sub

        ''' <summary>fileName is the local file whose bytes are sent.</summary>
        Public Sub AddFileVar(varName As String, fileName As String)
            moFileVars.Add(New KeyValuePair(Of String, String)(varName, fileName))
        End Sub

        ''' <summary>Posts the variables and files; an HTTP error throws a WebException.</summary>
        Public Sub Upload()
            Dim boundary As String = "----------" & Guid.NewGuid().ToString("N")
            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "multipart/form-data; boundary=" & boundary
            If Authorization.Length > 0 Then request.Headers("Authorization") = Authorization
            Using body As New MemoryStream
                Dim write = Sub(text As String)
                                Dim b() As Byte = Encoding.UTF8.GetBytes(text)
                                body.Write(b, 0, b.Length)
                            End Sub
                For Each v In moFormVars
                    write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & v.Key & """" & vbCrLf & vbCrLf & v.Value & vbCrLf)
                Next
                For Each f In moFileVars
                    write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """; filename=""" & Path.GetFileName(f.Value) & """" & vbCrLf &
                          "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
                    Dim data() As Byte = File.ReadAllBytes(f.Value)
                    body.Write(data, 0, data.Length)
                    write(vbCrLf)
                Next
                write("--" & boundary & "--" & vbCrLf)
                request.ContentLength = body.Length
                Using s As Stream = request.GetRequestStream()
                    body.WriteTo(s)
                End Using
            End Using
            request.GetResponse().Close()
        End Sub
    End Class
End Namespace

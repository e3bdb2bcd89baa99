' Stand-in for ITHit.WebDAV.Client (the library is not served): WebDavSession, IFolder and
' IResource over HttpWebRequest, with only what src/Support/DiaryEmails.vb uses. PROPFIND opens a
' folder, MKCOL creates one, PUT writes a resource. An HTTP error throws a WebException.
Imports System.Net

Namespace ITHit.WebDAV.Client
    Public Interface IFolder
        Function CreateFolder(name As String) As IFolder
        Function CreateResource(name As String) As IResource
    End Interface

    Public Interface IResource
        ''' <summary>
        ''' A stream whose bytes are PUT to the resource as soon as contentLength bytes have been
        ''' written (or when it is closed before that).
        ''' </summary>
        Function GetWriteStream(contentLength As Long) As Stream
    End Interface

    Public Class WebDavSession
        ''' <summary>Headers sent with each request.</summary>
        Public ReadOnly Property CustomHeaders As New Dictionary(Of String, String)

        ''' <summary>The licence is accepted and ignored.</summary>
        Public Sub New(license As String)
        End Sub

        Public Function OpenFolder(path As String) As IFolder
            Dim url As String = If(path.EndsWith("/"), path, path & "/")
            Send("PROPFIND", url, Nothing, "0")
            Return New WebDavItem(Me, url)
        End Function

        Friend Sub Send(method As String, url As String, data() As Byte, depth As String)
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = method
            For Each h In CustomHeaders
                request.Headers(h.Key) = h.Value
            Next
            If depth IsNot Nothing Then request.Headers("Depth") = depth
            If data IsNot Nothing Then
                request.ContentLength = data.Length
                Using s As Stream = request.GetRequestStream()
                    s.Write(data, 0, data.Length)
                End Using
            End If
            request.GetResponse().Close()
        End Sub
    End Class

    ''' <summary>A folder (its URL ends in "/") or a resource.</summary>
    Friend Class WebDavItem
        Implements IFolder, IResource

        Private moSession As WebDavSession
        Private msUrl As String

        Friend Sub New(session As WebDavSession, url As String)
            moSession = session
            msUrl = url
        End Sub

        Public Function CreateFolder(name As String) As IFolder Implements IFolder.CreateFolder
            Dim url As String = msUrl & Uri.EscapeDataString(name) & "/"
            moSession.Send("MKCOL", url, Nothing, Nothing)
            Return New WebDavItem(moSession, url)
        End Function

        Public Function CreateResource(name As String) As IResource Implements IFolder.CreateResource
            Return New WebDavItem(moSession, msUrl & Uri.EscapeDataString(name))
        End Function

        Public Function GetWriteStream(contentLength As Long) As Stream Implements IResource.GetWriteStream
            Return New PutStream(moSession, msUrl, contentLength)
        End Function
    End Class

    ''' <summary>Collects the bytes and PUTs them once the announced length is reached, or on Close.</summary>
    Friend Class PutStream
        Inherits MemoryStream

        Private moSession As WebDavSession
        Private msUrl As String
        Private mlLength As Long
        Private mbSent As Boolean = False

        Friend Sub New(session As WebDavSession, url As String, contentLength As Long)
            moSession = session
            msUrl = url
            mlLength = contentLength
        End Sub

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            MyBase.Write(buffer, offset, count)
            If Length >= mlLength Then Put()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Put()
            MyBase.Dispose(disposing)
        End Sub

        Private Sub Put()
            If mbSent Then Return
            mbSent = True
            moSession.Send("PUT", msUrl, ToArray(), Nothing)
        End Sub
    End Class
End Namespace

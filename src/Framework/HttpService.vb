Imports System.IO
Imports System.Net

Namespace Framework
Public Class HTTPService
    Public Enum HTTPMethod As Short
        HTTP_GET
        HTTP_POST
        HTTP_DELETE
        HTTP_PUT
        HTTP_PROPFIND
    End Enum

    ''' <summary>
    ''' Returns the reply body as a String typed as Object. On an HTTP error it throws an Exception
    ''' carrying the error body, the message and the status code.
    ''' </summary>
    Public Shared Function Send(URL As String, Optional PostData As String = "", Optional Method As HTTPMethod = HTTPMethod.HTTP_GET, Optional ContentType As String = "", Optional headerString As String = "", Optional splitHeader As Boolean = False, Optional userId As String = "", Optional pwd As String = "", Optional encodedContentLength As Boolean = False, Optional allowAutoRedirect As Boolean = True, Optional useTLS12 As Boolean = True, Optional appendErrorException As Boolean = True) As Object
        Dim request As HttpWebRequest = HttpWebRequest.Create(URL)
        If useTLS12 Then ' Use TLS 1.2
            ' This setting is process-wide, so it applies to every later request in the
            ' application, not just this one. It enables TLS 1.0 and 1.2 only.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls12
        End If

        Dim response As HttpWebResponse
        Dim streamWriter As StreamWriter
        Dim streamReader As StreamReader
        Dim respData As String

        ' Credentials are attached only when both the user and the password are non-empty.
        If (userId.Length > 0) And (pwd.Length > 0) Then
            Dim networkCredential As New System.Net.NetworkCredential(userId, pwd)
            request.Credentials = networkCredential
        End If

        ' Drops the five-character "HTTP_" prefix, so HTTP_PROPFIND sends "PROPFIND". New enum
        ' members must keep that prefix.
        request.Method = Method.ToString().Substring(5)

        If headerString.Length > 0 Then
            If splitHeader Then
                ' With splitHeader, each "^"-separated piece must be a full "Name: value" header.
                ' For example, "A: 1^B: 2" adds two headers.
                Dim headers() As String = headerString.Split("^")
                For intC As Integer = 0 To headers.Length() - 1
                    request.Headers.Add(headers(intC))
                Next
            Else
                request.Headers.Add(headerString)
            End If
        End If


        If Method = HTTPMethod.HTTP_POST Then
            If (PostData <> "") Then
                If (ContentType = "") Then
                    ' NOTE: In order for the post data to be read at the other end, the content-type
                    ' must be set correctly.  In this overload of the function, if the content-type is not specified
                    ' and there is post data, we assume form-urlencoded post data (name=value) where the 
                    ' PostData is a set of one or more name and value pairs.  Form-urlencoded data is separated by '&'
                    ContentType = "application/x-www-form-urlencoded"
                End If
            End If
        End If

        ' If the content type was passed in or was set above in setting up for URL encoded post
        ' data, set the content type of the request.
        If ContentType <> "" Then
            request.ContentType = ContentType

            ' The content length is computed before posting the data, since unless you pass the length
            ' in the ContentLength property, HttpWebRequest sends the post data in chunks.


            If encodedContentLength Then
                ' PostData.Length counts UTF-16 characters, but the body goes out as UTF-8.
                ' Non-ASCII text therefore needs encodedContentLength: "é" is 1 character but 2
                ' bytes.
                request.ContentLength = System.Text.Encoding.UTF8.GetBytes(PostData).Length
            Else
                request.ContentLength = PostData.Length
            End If

        End If

        If Method = HTTPMethod.HTTP_PUT Then
            Dim nBytes = System.Text.Encoding.UTF8.GetBytes(PostData)
            ' Raises an unset length (-1), or a character count, to the UTF-8 byte count before
            ' the body is written.
            If request.ContentLength < nBytes.Length Then
                request.ContentLength = nBytes.Length
            End If
            Dim requestStream As Stream = request.GetRequestStream()
            requestStream.Write(nBytes, 0, nBytes.Length)
            requestStream.Close()
        End If

        ' Note: PostData was updated during ContentType if statement above, so it should
        ' be available in both instances here.
        ' When writing out the PostData, the string name should appear as: name=value&  
        ' That is, the text name, followed by '=', followed by the text value of the variable,
        ' followed by an ampersand if there are more variables.
        ' Exclude HTTP GET as this creates post data 0 length stream causing error.
        If Method = HTTPMethod.HTTP_POST Or Method = HTTPMethod.HTTP_PROPFIND Or (Method = HTTPMethod.HTTP_DELETE And request.ContentLength > 0) Then
            Try
                streamWriter = New StreamWriter(request.GetRequestStream())
                streamWriter.Write(PostData)
            Catch ex As Exception
                Throw ex
            Finally
                If streamWriter IsNot Nothing Then streamWriter.Close()
            End Try
        End If

        Try
            request.AllowAutoRedirect = allowAutoRedirect

            ' Sets the values for the HttpWebResponse and StreamReader calls to get the
            ' data back from the webserver/url.
            response = request.GetResponse()
            streamReader = New StreamReader(response.GetResponseStream())

            ' With redirects off, the caller gets the Location header instead of the body, or
            ' Nothing when the reply has none.
            If Not allowAutoRedirect Then
                respData = response.Headers("Location")
            Else
                respData = streamReader.ReadToEnd()
            End If
        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                streamReader = New StreamReader(ex.Response.GetResponseStream())
                respData = streamReader.ReadToEnd()
            End If
            Dim errorCode As String = ""
            Dim errResp As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If (errResp IsNot Nothing) Then
                errorCode = CStr(errResp.StatusCode)
            End If
            ' With no response, respData is Nothing and the text starts at "   EXCEPTION:". CStr
            ' of the status enum gives its number, so a 404 reply ends with "CODE: 404".
            Throw New Exception(respData & "   EXCEPTION: " & ex.Message & "; CODE: " & errorCode)
        Finally
            If streamReader IsNot Nothing Then streamReader.Close()
        End Try

        Return respData

    End Function
End Class
End Namespace

' Signs Amazon S3 uploads with AWS Signature Version 4 and sends them with HttpWebRequest.
' PrepareRequest turns a server URL, bucket, object path and key pair into an https URL and fills
' the caller's header dictionary with x-amz-date, x-amz-content-sha256 and Authorization. PutFile
' must then get that same URL and dictionary so it can stream the file. The private helpers choose
' path-style or virtual-host addressing by whether the bucket name has uppercase letters. They
' also read the region from the host name and supply the hashing, HMAC, hex and URI-encoding steps
' that the signature rests on.
Imports System
Imports System.Net
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Namespace Support
    Friend Class AwsSigV4

        ' Builds the canonical request, computes the AWS SigV4 Authorization header, merges
        ' the needed headers (Authorization, x-amz-date, x-amz-content-sha256) into
        ' extraRequestHeaders, and returns the final requestURL. No network calls are made.
        Friend Shared Function PrepareRequest(requestMethod As String, serverURL As String, bucketName As String, path As String, accessKey As String, secretAccessKey As String, ByRef extraRequestHeaders As Dictionary(Of String, String)) As String
            ' The parameter is ByRef, so a Nothing argument is replaced by a new dictionary handed
            ' back to the caller; otherwise the caller's dictionary is changed in place, and
            ' PutFile sends every entry in it.
            If extraRequestHeaders Is Nothing Then extraRequestHeaders = New Dictionary(Of String, String)

            ' Host and canonicalURI must agree on addressing style. For bucket "logs" on
            ' "s3.amazonaws.com" the host becomes "logs.s3.amazonaws.com" and the URI starts at
            ' the object. For "Logs" the host stays "s3.amazonaws.com" and the URI begins "/Logs".
            Dim host As String = BuildHost(serverURL, bucketName)

            ' Build path: encode each segment, prefix with bucket when using path-style
            Dim segments As String() = path.TrimStart("/"c).Split("/"c)
            ' Segments are encoded one by one, so "/a b/c.txt" becomes "a%20b/c.txt"; empty
            ' segments are kept, so "a//b" stays "a//b".
            For i As Integer = 0 To segments.Length - 1
                segments(i) = AwsUriEncode(segments(i), False)
            Next

            Dim canonicalURI As String = PathStylePrefix(bucketName) & "/" & String.Join("/", segments)
            Dim requestURL As String = "https://" & host & canonicalURI

            ' One timestamp feeds both amzDate and dateStamp, so the header time and the scope
            ' date cannot disagree near midnight UTC.
            Dim now As DateTime = DateTime.UtcNow
            Dim amzDate As String = now.ToString("yyyyMMddTHHmmssZ", Globalization.CultureInfo.InvariantCulture)
            Dim dateStamp As String = now.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Dim region As String = GetRegionFromHost(host, bucketName)

            extraRequestHeaders("x-amz-date") = amzDate
            ' UNSIGNED-PAYLOAD leaves the body unhashed, which lets PutFile stream the file; the
            ' same literal must close the canonical request.
            extraRequestHeaders("x-amz-content-sha256") = "UNSIGNED-PAYLOAD"

            ' Collect all headers to sign (lowercase keys, sorted)
            Dim signedHeaders As New SortedDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            signedHeaders("host") = host
            ' Only x-amz-* headers and content-type are signed besides host; any other header in
            ' the dictionary, including an Authorization from an earlier call, is sent unsigned.
            For Each kv In extraRequestHeaders
                If kv.Key.StartsWith("x-amz-", StringComparison.OrdinalIgnoreCase) OrElse
                   kv.Key.Equals("content-type", StringComparison.OrdinalIgnoreCase) Then
                    signedHeaders(kv.Key.ToLower()) = kv.Value.Trim()
                End If
            Next

            ' Build canonical request
            Dim canonicalHeaders As New StringBuilder()
            Dim signedHeadersList As New StringBuilder()
            Dim firstHeader As Boolean = True
            ' SortedDictionary yields keys in ascending order, giving one "name:value" line per
            ' header and a list such as "host;x-amz-content-sha256;x-amz-date".
            For Each kv In signedHeaders
                canonicalHeaders.Append(kv.Key & ":" & kv.Value & vbLf)
                If Not firstHeader Then signedHeadersList.Append(";")
                signedHeadersList.Append(kv.Key)
                firstHeader = False
            Next

            ' The lines are method, URI, an empty query string, the header block, the signed list
            ' and the payload marker. The header block's own trailing newline plus this one leaves
            ' a blank line. Any change here alters the hash and breaks the signature.
            Dim canonicalRequest As String = requestMethod & vbLf &
                                             canonicalURI & vbLf &
                                             vbLf &
                                             canonicalHeaders.ToString() & vbLf &
                                             signedHeadersList.ToString() & vbLf &
                                             "UNSIGNED-PAYLOAD"

            ' Build string to sign
            Dim credentialScope As String = dateStamp & "/" & region & "/s3/aws4_request"
            Dim stringToSign As String = "AWS4-HMAC-SHA256" & vbLf &
                                         amzDate & vbLf &
                                         credentialScope & vbLf &
                                         Sha256HexLower(canonicalRequest)

            ' Derive signing key and sign
            Dim kSecret As Byte() = Encoding.UTF8.GetBytes("AWS4" & secretAccessKey)
            ' Each HMAC keys on the previous result in the fixed order date, region, service,
            ' terminator; the secret enters only once, prefixed with "AWS4".
            Dim kDate As Byte() = HmacSha256(kSecret, dateStamp)
            Dim kRegion As Byte() = HmacSha256(kDate, region)
            Dim kService As Byte() = HmacSha256(kRegion, "s3")
            Dim kSignature As Byte() = HmacSha256(kService, "aws4_request")
            Dim signature As String = BytesToHexLower(HmacSha256(kSignature, stringToSign))

            ' SignedHeaders must repeat exactly the list that was hashed, and Credential the same
            ' scope, or verification fails.
            extraRequestHeaders("Authorization") = "AWS4-HMAC-SHA256 Credential=" & accessKey & "/" &
                                                  credentialScope & ", SignedHeaders=" & signedHeadersList.ToString() &
                                                  ", Signature=" & signature

            Return requestURL
        End Function

        ' Streams the local file to requestURL using the pre-signed extraRequestHeaders.
        Friend Shared Function PutFile(requestURL As String, extraRequestHeaders As Dictionary(Of String, String), localFilePath As String, ByRef errorMsg As String) As Boolean
            ' Returns True only when GetResponse completes without throwing. HttpWebRequest raises
            ' WebException for error status codes, and FileInfo.Length throws for a missing file,
            ' so both end in the Catch with errorMsg set.
            Try
                Dim fi As New FileInfo(localFilePath)

                Dim req As HttpWebRequest = CType(WebRequest.Create(requestURL), HttpWebRequest)
                req.Method = "PUT"
                ' With the length fixed from the file size and buffering off, the body is sent
                ' while it is copied rather than held in memory; the bytes written must match this
                ' length.
                req.ContentLength = fi.Length
                req.AllowWriteStreamBuffering = False

                For Each kv In extraRequestHeaders
                    ' HttpWebRequest rejects restricted headers in Headers.Add, so content-type
                    ' goes through its property and content-length and date are skipped.
                    Select Case kv.Key.ToLower()
                        Case "content-type"
                            req.ContentType = kv.Value
                        Case "content-length", "date"
                            ' Set automatically by HttpWebRequest
                        Case Else
                            req.Headers.Add(kv.Key, kv.Value)
                    End Select
                Next

                Using stream As FileStream = New FileStream(localFilePath, FileMode.Open, FileAccess.Read)
                    Using reqStream As Stream = req.GetRequestStream()
                        stream.CopyTo(reqStream)
                    End Using
                End Using

                Using resp As HttpWebResponse = CType(req.GetResponse(), HttpWebResponse)
                    Return True
                End Using
            Catch ex As Exception
                If TypeOf ex Is WebException AndAlso CType(ex, WebException).Response IsNot Nothing Then CType(ex, WebException).Response.Close()
                errorMsg = ex.Message
                Return False
            End Try
        End Function

        ' ---------------------------------------------------------------
        ' Path-style private helpers
        ' ---------------------------------------------------------------

        Private Shared Function UsePathStyle(bucketName As String) As Boolean
            ' Bucket names with uppercase letters are illegal in DNS-style AWS URLs
            ' but perfectly legal in path-style endpoints. Use path-style for those only.
            Return bucketName <> bucketName.ToLowerInvariant()
        End Function

        Private Shared Function PathStylePrefix(bucketName As String) As String
            Return If(UsePathStyle(bucketName), "/" & AwsUriEncode(bucketName, False), "")
        End Function

        Private Shared Function BuildHost(serverURL As String, bucketName As String) As String
            ' Accept either a bare hostname or a full URL and return just the hostname.
            Dim u As String = serverURL
            ' Without a scheme, as in "s3.amazonaws.com", new Uri would reject the bare name, so
            ' https is assumed; Host also drops any port and path.
            If Not u.Contains("://") Then u = "https://" & u
            Dim serverHost As String = New System.Uri(u).Host.ToLowerInvariant()

            If UsePathStyle(bucketName) Then Return serverHost ' path-style: bucket is in the path

            ' DNS-style: prepend bucket to host unless it's already included
            If Not serverHost.StartsWith(bucketName.ToLower() & ".") Then
                ' This branch runs only for names without uppercase letters, so prepending the
                ' bucket keeps the host lowercase.
                Return bucketName & "." & serverHost
            End If
            Return serverHost
        End Function

        Private Shared Function GetRegionFromHost(host As String, bucketName As String) As String
            ' https://s3-us-west-1.amazonaws.com/bucket  or  bucket.s3-us-west-1.amazonaws.com
            Dim parts As String() = host.Split("."c)
            ' For "logs.s3-us-west-1.amazonaws.com" with bucket "logs", the search starts after
            ' the bucket label and returns "us-west-1". Skipping that label keeps a bucket named
            ' like "s3-x" from being read as a region.
            For j As Integer = If(host.StartsWith(bucketName & ".", StringComparison.Ordinal), 1, 0) To parts.Length - 1
                If parts(j).StartsWith("s3-") AndAlso parts(j).Length > 3 Then Return parts(j).Substring(3)
            Next
            ' For "logs.s3.eu-west-2.amazonaws.com" this returns "eu-west-2"; "s3.amazonaws.com"
            ' is followed by "amazonaws", so it falls through.
            For i As Integer = 0 To parts.Length - 1
                If parts(i) = "s3" AndAlso i + 1 < parts.Length AndAlso parts(i + 1) <> "amazonaws" Then
                    Return parts(i + 1)
                End If
            Next
            ' One hard-coded bucket name maps to us-west-1; every other unmatched host gets
            ' us-east-1.
            If bucketName = "evrebex-west" Then Return "us-west-1"
            Return "us-east-1"
        End Function

        ' ---------------------------------------------------------------
        ' Crypto helpers
        ' ---------------------------------------------------------------

        Private Shared Function HmacSha256(key As Byte(), data As String) As Byte()
            Using hmac As New HMACSHA256(key)
                Return hmac.ComputeHash(Encoding.UTF8.GetBytes(data))
            End Using
        End Function

        Private Shared Function Sha256HexLower(data As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return BytesToHexLower(sha.ComputeHash(Encoding.UTF8.GetBytes(data)))
            End Using
        End Function

        Private Shared Function BytesToHexLower(bytes As Byte()) As String
            ' Each byte becomes two lowercase hex digits, so a 32-byte hash gives 64 characters.
            Dim sb As New StringBuilder(bytes.Length * 2)
            For Each b As Byte In bytes
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Escaping works on UTF-8 bytes, so a space becomes "%20" and "é" becomes "%C3%A9";
        ''' letters, digits and '-', '_', '.', '~' pass through.
        ''' </summary>
        Private Shared Function AwsUriEncode(value As String, encodeSlash As Boolean) As String
            Dim result As New StringBuilder()
            For Each b As Byte In Encoding.UTF8.GetBytes(value)
                Dim isUnreserved As Boolean =
                    (b >= AscW("A"c) AndAlso b <= AscW("Z"c)) OrElse
                    (b >= AscW("a"c) AndAlso b <= AscW("z"c)) OrElse
                    (b >= AscW("0"c) AndAlso b <= AscW("9"c)) OrElse
                    b = 45 OrElse b = 95 OrElse b = 46 OrElse b = 126

                If isUnreserved Then
                    result.Append(ChrW(b))
                ElseIf b = AscW("/"c) AndAlso Not encodeSlash Then
                    result.Append("/"c)
                Else
                    ' Uppercase hex — required by AWS canonical-request spec
                    result.Append("%")
                    result.Append(b.ToString("X2"))
                End If
            Next
            Return result.ToString()
        End Function

    End Class
End Namespace

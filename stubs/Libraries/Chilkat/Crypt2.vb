' Stand-in replacing the Chilkat library (not served): Crypt2, with only the members the program
' calls. The work is handed to System.Security.Cryptography (AES and hash algorithms).
Imports System.Security.Cryptography

Namespace Chilkat

    ''' <summary>
    ''' AES encryption and hashing of strings. Strings are taken as Windows-1252 ("ansi") bytes; a
    ''' key or IV shorter than needed is padded with zero bytes, a longer one cut.
    ''' </summary>
    Public Class Crypt2
        Inherits LastErrorBase

        Private Shared ReadOnly moCharset As Encoding = Encoding.GetEncoding(1252)
        Private mbKey As Byte() = {}
        Private mbIV As Byte() = {}

        ''' <summary>Only "aes".</summary>
        Public Property CryptAlgorithm As String = "aes"
        ''' <summary>"cbc" or "ecb".</summary>
        Public Property CipherMode As String = "cbc"
        ''' <summary>Bits: 128, 192 or 256.</summary>
        Public Property KeyLength As Integer = 256
        ''' <summary>Only 0 (PKCS#7).</summary>
        Public Property PaddingScheme As Integer = 0
        ''' <summary>"hex" (upper case) or "base64", for the ...ENC methods.</summary>
        Public Property EncodingMode As String = "base64"
        ''' <summary>A name such as "md5", "sha1" or "sha256".</summary>
        Public Property HashAlgorithm As String = "sha1"
        ''' <summary>Key for HMAC; the plain hash methods do not use it.</summary>
        Public Property SecretKey As Byte()

        Public Sub SetEncodedKey(ByVal keyStr As String, ByVal encoding As String)
            mbKey = Decode(keyStr, encoding)
        End Sub

        Public Sub SetEncodedIV(ByVal ivStr As String, ByVal encoding As String)
            mbIV = Decode(ivStr, encoding)
        End Sub

        Public Function EncryptString(ByVal str As String) As Byte()
            Return Attempt(Of Byte())(Nothing, Function() Transform(moCharset.GetBytes(str), True))
        End Function

        Public Function EncryptStringENC(ByVal str As String) As String
            Return Attempt(Of String)(Nothing, Function() Encode(Transform(moCharset.GetBytes(str), True), EncodingMode))
        End Function

        Public Function DecryptString(ByVal data As Byte()) As String
            Return Attempt(Of String)(Nothing, Function() moCharset.GetString(Transform(data, False)))
        End Function

        Public Function DecryptStringENC(ByVal str As String) As String
            Return Attempt(Of String)(Nothing, Function() moCharset.GetString(Transform(Decode(str, EncodingMode), False)))
        End Function

        Public Function HashString(ByVal str As String) As Byte()
            Return Attempt(Of Byte())(Nothing, Function() Hash(moCharset.GetBytes(str)))
        End Function

        Public Function HashStringENC(ByVal str As String) As String
            Return Attempt(Of String)(Nothing, Function() Encode(Hash(moCharset.GetBytes(str)), EncodingMode))
        End Function

        ''' <summary>
        ''' An empty body here, whereas Chilkat's Dispose releases the native resources the object
        ''' holds.
        ''' </summary>
        Public Sub Dispose()
        End Sub

        Private Function Hash(ByVal bData As Byte()) As Byte()
            Using oHash = Security.Cryptography.HashAlgorithm.Create(HashAlgorithm)
                If oHash Is Nothing Then Throw New NotSupportedException("Hash algorithm " & HashAlgorithm & " is not supported.")
                Return oHash.ComputeHash(bData)
            End Using
        End Function

        ' Empty input gives empty output.
        Private Function Transform(ByVal bData As Byte(), ByVal bEncrypt As Boolean) As Byte()
            ' Any cipher other than AES throws here, while Chilkat's Crypt2 also offers other
            ' algorithms such as DES, Blowfish and Twofish.
            If Not String.Equals(CryptAlgorithm, "aes", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("Cipher " & CryptAlgorithm & " is not supported.")
            If PaddingScheme <> 0 Then Throw New NotSupportedException("Padding scheme " & PaddingScheme & " is not supported.")
            If bData.Length = 0 Then Return bData
            Using oAes = Aes.Create()
                oAes.Mode = DirectCast([Enum].Parse(GetType(Security.Cryptography.CipherMode), CipherMode, True), Security.Cryptography.CipherMode)
                oAes.Padding = PaddingMode.PKCS7
                oAes.KeySize = KeyLength
                oAes.Key = Fit(mbKey, KeyLength \ 8)
                oAes.IV = Fit(mbIV, 16)
                Using oTransform = If(bEncrypt, oAes.CreateEncryptor(), oAes.CreateDecryptor())
                    Return oTransform.TransformFinalBlock(bData, 0, bData.Length)
                End Using
            End Using
        End Function

        Private Shared Function Fit(ByVal bData As Byte(), ByVal iLength As Integer) As Byte()
            Dim bResult(iLength - 1) As Byte
            Array.Copy(bData, bResult, Math.Min(bData.Length, iLength))
            Return bResult
        End Function

        ''' <summary>"ascii", "hex" or "base64" text to bytes.</summary>
        Private Shared Function Decode(ByVal sText As String, ByVal sEncoding As String) As Byte()
            Select Case LCase(sEncoding)
                Case "ascii"
                    Return moCharset.GetBytes(sText)
                Case "hex"
                    Dim bResult(sText.Length \ 2 - 1) As Byte
                    For i As Integer = 0 To bResult.Length - 1
                        bResult(i) = Convert.ToByte(sText.Substring(i * 2, 2), 16)
                    Next
                    Return bResult
                Case "base64"
                    Return Convert.FromBase64String(sText)
                Case Else
                    Throw New NotSupportedException("Encoding " & sEncoding & " is not supported.")
            End Select
        End Function

        Private Shared Function Encode(ByVal bData As Byte(), ByVal sEncoding As String) As String
            Select Case LCase(sEncoding)
                Case "hex"
                    Return BitConverter.ToString(bData).Replace("-", "")
                Case "base64"
                    Return Convert.ToBase64String(bData)
                Case Else
                    ' Only hex and base64 are encoded here, and Decode adds only ascii; any other
                    ' name throws, whereas Chilkat's EncodingMode also accepts encodings such as
                    ' "base64url" and "quoted-printable".
                    Throw New NotSupportedException("Encoding " & sEncoding & " is not supported.")
            End Select
        End Function
    End Class

End Namespace

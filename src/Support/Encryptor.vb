Imports Chilkat
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web

Namespace Support
''' <summary>
''' Wraps one Chilkat Crypt2 object to encrypt and decrypt strings with AES-128 in CBC mode, using a
''' caller-supplied ASCII key, and to make MD5 hashes. The constructor unlocks the Chilkat bundle
''' for every new instance. The single crypt object is shared by all methods, so each method sets
''' its own algorithm, key and encoding before use, and Dispose releases it.
''' </summary>
Public Class Encryptor
    Dim crypt As New Chilkat.Crypt2
    Dim byteConv As New ASCIIEncoding

    Sub New()
        ' This has to run every time. The license info does
        '  not persist (because it is easily picked out of memory)
        Dim unlockSuccess As Boolean
        Dim glob As New Chilkat.Global()
        unlockSuccess = glob.UnlockBundle("CHILKAT_UNLOCK_CODE")
    End Sub

    Public Sub Dispose()
        byteConv = Nothing
        crypt.Dispose()
    End Sub


    ''' <summary>
    ''' Null or empty input returns an empty string. With ReturnHex True the ciphertext comes back
    ''' as hex; with False its raw bytes are decoded as ASCII text.
    ''' </summary>
    Public Function Encrypt(ByVal Source As String, ByVal Key As String, Optional ByVal ReturnHex As Boolean = True) As String

        Dim sOutData As String

        If Source Is Nothing Then
            Encrypt = ""
        ElseIf Source.Length = 0 Then
            Encrypt = ""
        Else
            ' If the crypt field is Nothing, the bundle is unlocked again and a new Crypt2 is
            ' created before use.
            If crypt Is Nothing Then
                Dim glob2 As New Chilkat.Global()
                Dim unlockSuccess2 As Boolean
                unlockSuccess2 = glob2.UnlockBundle("CHILKAT_UNLOCK_CODE")
                crypt = New Chilkat.Crypt2()
            End If


            crypt.CryptAlgorithm = "aes"
            crypt.CipherMode = "cbc"
            crypt.KeyLength = 128
            crypt.PaddingScheme = 0
            crypt.EncodingMode = "hex"

            Dim ivHex As String
            ivHex = ""
            crypt.SetEncodedIV(ivHex, "ascii")

            Dim keyHex As String
            keyHex = Key
            ' The key is read as ASCII text, so each character supplies one key byte.
            crypt.SetEncodedKey(keyHex, "ascii")

            If ReturnHex = True Then
                sOutData = crypt.EncryptStringENC(Source)
            Else
                sOutData = byteConv.GetString(crypt.EncryptString(Source))
            End If

            Encrypt = sOutData
        End If
    End Function

    ''' <summary>
    ''' HexString must match the ReturnHex used when encrypting.
    ''' </summary>
    Public Function Decrypt(ByVal Source As String, ByVal Key As String, Optional ByVal HexString As Boolean = True) As String
        Dim sOutData As String
        ' Only the first 16 characters are used, matching the 128-bit key length: a 20-character
        ' key keeps its first 16.
        If Key.Length > 16 Then Key = Key.Substring(0, 16)

        crypt.CryptAlgorithm = "aes"
        crypt.CipherMode = "cbc"
        crypt.KeyLength = 128
        crypt.PaddingScheme = 0

        Dim ivHex As String
        ivHex = ""
        crypt.SetEncodedIV(ivHex, "ascii")

        Dim keyHex As String
        keyHex = Key
        crypt.SetEncodedKey(keyHex, "ascii")

        If HexString = True Then
            crypt.EncodingMode = "hex"
            sOutData = crypt.DecryptStringENC(Source)
        Else
            sOutData = crypt.DecryptString(byteConv.GetBytes(Source))
        End If

        Decrypt = sOutData
    End Function

    ''' <summary>
    ''' Hashes Source with Key appended, so "abc" with key "k" hashes "abck". The Key bytes also
    ''' become the SecretKey, and the result is hex unless ReturnHex is False.
    ''' </summary>
    Public Function MD5Hash(ByVal Source As String, Optional ByVal Key As String = "", Optional ByVal ReturnHex As Boolean = True) As String
        crypt.HashAlgorithm = "md5"
        crypt.EncodingMode = "hex"
        crypt.SecretKey = byteConv.GetBytes(Key)

        If ReturnHex Then
            Return crypt.HashStringENC(Source & Key)
        Else
            Return byteConv.GetString(crypt.HashString(Source & Key))
        End If


    End Function

End Class
End Namespace

' Collects environment details for diagnostics: the .NET Framework versions recorded in the local
' machine registry, the database server's version text, and file versions of the DLLs in an
' application's bin folder. A second class offers shared AES string encryption and decryption
' helpers and a SHA-512 hash. versionCheck runs two registry scans in a fixed order, and each
' appends through WriteVersion into the instance field versionString, so entries appear in the
' order found. That field is never reset, so a second versionCheck on the same object appends to
' the earlier result. The encryption helpers hold no state.
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.Win32


Public Class DotNetFrameworkVersion

    ''' <summary>
    ''' Pipe-delimited accumulator that starts with the leading separator, so a machine with 3.5 SP1
    ''' and 4.8 yields "|3.5 Service Pack 1|4.8|".
    ''' </summary>
    Private versionString As String = "|"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' The pre-4.5 keys are scanned first, then v4\Full, so older versions precede the 4.x entry in
    ''' the returned string.
    ''' </summary>
    Public Function versionCheck() As String
        Get1To45VersionFromRegistry()
        Get45PlusFromRegistry()

        Return versionString
    End Function

    ' Checking the version using >= will enable forward compatibility.
    Private Sub WriteVersion(version As String, Optional spLevel As String = "")

        version = version.Trim()

        ' Registry keys without a Version value reach here as blank and add nothing, which lets
        ' the callers pass names without checking them.
        If (String.IsNullOrEmpty(version)) Then Return

        Dim spStr As String = ""
        ' For example, version "3.5" with spLevel "1" appends "3.5 Service Pack 1|", and an empty
        ' spLevel appends just "3.5|".
        If Not String.IsNullOrEmpty(spLevel) Then spStr = " Service Pack " & spLevel

        versionString &= String.Format("{0}{1}", version, spStr) & "|"

    End Sub

    Private Sub Get1To45VersionFromRegistry()
        Using ndpKey As RegistryKey =
            Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\")
            For Each versionKeyName As String In ndpKey.GetSubKeyNames()
                ' v4 is skipped here because its Full subkey is read separately by
                ' Get45PlusFromRegistry.
                If versionKeyName = "v4" Then Continue For
                ' Only subkeys whose names begin with "v" are treated as version folders, and all
                ' others are ignored.
                If versionKeyName.StartsWith("v") Then

                    Dim versionKey As RegistryKey =
                        ndpKey.OpenSubKey(versionKeyName)
                    Dim name As String =
                        CStr(versionKey.GetValue("Version", ""))
                    Dim sp As String =
                        versionKey.GetValue("SP", "").ToString()
                    Dim install As String =
                        versionKey.GetValue("Install", "").ToString()

                    ' With no Install value the version is written without an SP. With one, it is
                    ' written only when Install is "1" and SP is non-empty.
                    If String.IsNullOrEmpty(install) Then
                        WriteVersion(name, "")
                    Else
                        If Not String.IsNullOrEmpty(sp) AndAlso install = "1" Then
                            WriteVersion(name, sp)
                        End If
                    End If
                    ' A version folder that carries its own Version value is finished; only
                    ' folders without one are searched through their child folders.
                    If Not String.IsNullOrEmpty(name) Then
                        Continue For
                    End If
                    For Each subKeyName As String In versionKey.GetSubKeyNames()

                        Dim subKey As RegistryKey =
                        versionKey.OpenSubKey(subKeyName)

                        ' The version key contains SP folder but it does not
                        ' have a Version...

                        name = subKey.GetValue("Version", "")
                        ' Some version-SP folder have versions...
                        If Not String.IsNullOrEmpty(name) Then sp = subKey.GetValue("SP", "").ToString()

                        ' sp keeps the parent's value unless this child has its own Version, so a
                        ' child without a Version still sees the parent's SP level.
                        install = subKey.GetValue("Install", "").ToString()

                        ' An empty name here is discarded by WriteVersion, so a child with neither
                        ' Version nor Install adds nothing.
                        If String.IsNullOrEmpty(install) Then
                            'No install info, use parent's version...
                            WriteVersion(name, "")
                        Else
                            If Not String.IsNullOrEmpty(sp) AndAlso
                                install = "1" Then
                                WriteVersion(name, sp)
                            ElseIf install = "1" Then
                                WriteVersion(name, "")
                            End If

                        End If

                    Next

                End If
            Next
        End Using
    End Sub

    Private Sub Get45PlusFromRegistry()

        ' OpenSubKey returns Nothing when v4\Full is absent, which the next check relies on.
        Using ndpKey As RegistryKey =
            Registry.LocalMachine.OpenSubKey(
                "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If ndpKey Is Nothing Then
                ' No version of 4.5 or later is installed
                Return
            End If
            ' A Version value is preferred, and the Release number is mapped only when Version is
            ' missing.
            If Not (ndpKey.GetValue("Version") Is Nothing) Then
                WriteVersion(ndpKey.GetValue("Version").ToString(), "")
            ElseIf (ndpKey IsNot Nothing) AndAlso
              (ndpKey.GetValue("Release") IsNot Nothing) Then
                ' Release is stored as a DWORD, so CInt converts it directly to the threshold
                ' number.
                WriteVersion(CheckFor45PlusVersion(CInt(ndpKey.GetValue("Release"))), "")
            End If
        End Using

    End Sub

    ' Checking the version using >= enables forward compatibility.
    Private Function CheckFor45PlusVersion(releaseKey As Integer) As String

        ' Thresholds are tested from highest to lowest and the first match wins: release 461814
        ' fails 533320 and 528040, then passes 461808, giving "4.7.2". Anything below 378389
        ' returns an empty string, which WriteVersion drops.
        If releaseKey >= 533320 Then
            Return "4.8.1"

        ElseIf releaseKey >= 528040 Then
            Return "4.8"

        ElseIf releaseKey >= 461808 Then
            Return "4.7.2"

        ElseIf releaseKey >= 461308 Then
            Return "4.7.1"

        ElseIf releaseKey >= 460798 Then
            Return "4.7"

        ElseIf releaseKey >= 394802 Then
            Return "4.6.2"

        ElseIf releaseKey >= 394254 Then
            Return "4.6.1"

        ElseIf releaseKey >= 393295 Then
            Return "4.6"

        ElseIf (releaseKey >= 379893) Then
            Return "4.5.2"

        ElseIf (releaseKey >= 378675) Then
            Return "4.5.1"

        ElseIf (releaseKey >= 378389) Then
            Return "4.5"
        End If

        ' This line should never execute. A non-null release key should mean 
        ' that 4.5 or later is installed.
        Return ""
    End Function

    Public Function GetSQLServerVersion(d As Support.DAL) As String
        d.RemoveParameters()
        ' @@Version yields a single row of server version text, aliased so the column can be read
        ' by name.
        Dim dr As DataRow = d.ExecuteDataRow(CommandType.Text, "SELECT @@Version AS Version")
        Return WelneLio.Support.Common.u.OverrideBlank(dr("Version"))
    End Function

    ''' <summary>
    ''' Scans only the top level of path\bin. Each file with a .dll extension, matched
    ''' case-insensitively, adds "name, version" or just the name when it has no file version, and
    ''' each line ends in CRLF. A missing folder returns an empty string.
    ''' </summary>
    Public Function GetDllVersions(path As String) As String
        Dim str As String = ""
        Dim newPath As String = path & "\bin"
        If FileIO.FileSystem.DirectoryExists(newPath) Then
            Dim di As New IO.DirectoryInfo(newPath)
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                If fi.Extension.ToLower() = ".dll" Then
                    Dim fileName As String = fi.Name.ToString()
                    Dim fileVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(fi.FullName)
                    If fileVersion.FileVersion Is Nothing Then
                        str &= fileName & vbCrLf
                    Else
                        str &= fileName & ", " & fileVersion.FileVersion.ToString() & vbCrLf
                    End If
                End If
            Next
        End If
        Return str
    End Function
End Class

Class Encryptor2

    Public Shared Function EncryptStringToBytes(plainText As String, Key As Byte(), IV As Byte()) As Byte()
        ' Check arguments.
        If plainText Is Nothing OrElse plainText.Length <= 0 Then
            ' Empty input is rejected with the same exception type as null.
            Throw New ArgumentNullException("plainText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        Dim encrypted() As Byte
        ' Create an Aes object
        ' with the specified key And IV.
        Using aesAlg As Object = System.Security.Cryptography.Aes.Create()
            ' aesAlg is declared As Object, so Key, IV and CreateEncryptor are late-bound calls. A
            ' key or IV of a size AES does not accept throws when assigned here.
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create an encryptor to perform the stream transform.
            Dim encryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for encryption.
            Using msEncrypt As New IO.MemoryStream()
                Using csEncrypt As New System.Security.Cryptography.CryptoStream(msEncrypt, encryptor, System.Security.Cryptography.CryptoStreamMode.Write)
                    ' The StreamWriter encodes the text as UTF-8, and disposing it closes the
                    ' CryptoStream, which writes the final padded block.
                    Using swEncrypt As New IO.StreamWriter(csEncrypt)

                        'Write all data to the stream.
                        swEncrypt.Write(plainText)
                    End Using
                    ' ToArray runs after the writer's disposal so the padded final block is
                    ' included, and a MemoryStream still returns its contents once closed.
                    encrypted = msEncrypt.ToArray()
                End Using
            End Using
        End Using


        ' Return the encrypted bytes from the memory stream.
        Return encrypted

    End Function

    ''' <summary>
    ''' Needs the same key and IV used by EncryptStringToBytes. With the wrong key, reading
    ''' typically fails with a padding CryptographicException.
    ''' </summary>
    Public Shared Function DecryptStringFromBytes(cipherText() As Byte, Key() As Byte, IV() As Byte) As String
        ' Check arguments.
        If cipherText Is Nothing OrElse cipherText.Length <= 0 Then
            Throw New ArgumentNullException("cipherText")
        End If
        If Key Is Nothing OrElse Key.Length <= 0 Then
            Throw New ArgumentNullException("Key")
        End If
        If IV Is Nothing OrElse IV.Length <= 0 Then
            Throw New ArgumentNullException("IV")
        End If
        ' Declare the string used to hold
        ' the decrypted text.
        Dim plaintext As String = Nothing

        ' Create an Aes object
        ' with the specified key And IV.
        Using aesAlg As Object = System.Security.Cryptography.Aes.Create()
            aesAlg.Key = Key
            aesAlg.IV = IV

            ' Create a decryptor to perform the stream transform.
            Dim decryptor As System.Security.Cryptography.ICryptoTransform = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

            ' Create the streams used for decryption.
            Using msDecrypt As New IO.MemoryStream(cipherText)
                Using csDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, decryptor, System.Security.Cryptography.CryptoStreamMode.Read)
                    ' The StreamReader decodes UTF-8 by default, matching the writer used for
                    ' encryption.
                    Using srDecrypt As New IO.StreamReader(csDecrypt)

                        ' Read the decrypted bytes from the decrypting stream
                        ' And place them in a string.
                        plaintext = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        End Using

        Return plaintext

    End Function

    ''' <summary>
    ''' Hashes the UTF-8 bytes of val with SHA-512 into a 64-byte digest. publicToken's content
    ''' never enters the hash; only its shape selects the output form. Base64 gives 88 characters
    ''' ending "==", while UrlTokenEncode swaps + and / for - and _, drops the padding and appends
    ''' its count, giving 86 characters plus "2".
    ''' </summary>
    Public Shared Function ComputeHash(val As String, Optional publicToken As String = "") As String

        Dim crypt As System.Security.Cryptography.SHA512 =
            System.Security.Cryptography.SHA512.Create()
        Dim hashValue() As Byte
        Dim encoding As System.Text.UTF8Encoding =
            New System.Text.UTF8Encoding()
        hashValue = encoding.GetBytes(val)
        hashValue = crypt.ComputeHash(hashValue)

        ' publicToken determines whether we base64 encode or UrlTokenEncode the hash value.
        If IsBase64(publicToken) Then
            Return Convert.ToBase64String(hashValue)
        Else
            Return HttpServerUtility.UrlTokenEncode(hashValue)
        End If

    End Function

    Private Shared Function IsBase64(val As Object) As Boolean
        ' Check whether the val is base64 string or not

        Dim rg As Text.RegularExpressions.Regex

        ' The pattern requires the text to end in "==" after groups of four characters, so "QQ=="
        ' matches while "QUI=" does not.
        rg = New Text.RegularExpressions.Regex(
                "^([A-Za-z0-9+\/]{4})*([A-Za-z0-9+\/]{4}|[A-Za-z0-9+\/]{3}=|[A-Za-z0-9+\/]{2})==$"
                )

        Try
            ' Run the regular expression against the variable being tested
            Dim mt As Text.RegularExpressions.Match
            ' val is an Object passed late-bound. Nothing or a non-string raises an exception that
            ' the Catch turns into False.
            mt = rg.Match(val)

            If mt.Success Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function

End Class

' Stand-in for nsoftware.IPWorksSSH.Sftp (the component is not served), handing the work on to
' SSH.NET. Only the members src/ArcManager.vb uses. RemoteFile and DeleteFile names are taken
' relative to RemotePath when it is set.
Imports Renci.SshNet

Namespace nsoftware.IPWorksSSH
    Public Class SftpDirListEventArgs
        Inherits EventArgs
        Public Property FileName As String
        Public Property FileSize As Long
        Public Property FileTime As String
    End Class

    Public Class SftpSSHServerAuthenticationEventArgs
        Inherits EventArgs
        Public Property Accept As Boolean
        ''' <summary>The server's host key as SSH sends it.</summary>
        Public Property HostKeyB As Byte()
    End Class

    Public Class Sftp
        Public Event OnDirList(sender As Object, e As SftpDirListEventArgs)
        Public Event OnSSHServerAuthentication(sender As Object, e As SftpSSHServerAuthenticationEventArgs)

        ''' <summary>Accepted and ignored.</summary>
        Public Property RuntimeLicense As String = ""
        Public Property SSHUser As String = ""
        Public Property SSHPassword As String = ""
        Public Property SSHHost As String = ""
        Public Property LocalFile As String = ""
        Public Property RemoteFile As String = ""
        Public Property RemotePath As String = ""

        Private mbAcceptAnyHostKey As Boolean = False
        Private moClient As SftpClient

        Public ReadOnly Property Connected As Boolean
            Get
                Return moClient IsNot Nothing AndAlso moClient.IsConnected
            End Get
        End Property

        ''' <summary>Only "SSHAcceptAnyServerHostKey=true|false" has an effect.</summary>
        Public Function Config(configurationString As String) As String
            Dim parts() As String = configurationString.Split("="c)
            If parts.Length = 2 AndAlso parts(0).Trim().ToLower() = "sshacceptanyserverhostkey" Then
                mbAcceptAnyHostKey = (parts(1).Trim().ToLower() = "true")
            End If
            ' Every call returns an empty string, even a bare setting name without "=", whereas
            ' the IPWorks Config returns that setting's current value when queried that way.
            Return ""
        End Function

        ''' <summary>Connects with password authentication. OnSSHServerAuthentication decides on the host key.</summary>
        Public Sub SSHLogon(sshHost As String, sshPort As Integer)
            Me.SSHHost = sshHost
            moClient = New SftpClient(New ConnectionInfo(sshHost, sshPort, SSHUser, New PasswordAuthenticationMethod(SSHUser, SSHPassword)))
            AddHandler moClient.HostKeyReceived, AddressOf HostKeyReceived
            moClient.Connect()
        End Sub

        Private Sub HostKeyReceived(sender As Object, e As Common.HostKeyEventArgs)
            Dim args As New SftpSSHServerAuthenticationEventArgs With {.Accept = mbAcceptAnyHostKey, .HostKeyB = e.HostKey}
            RaiseEvent OnSSHServerAuthentication(Me, args)
            e.CanTrust = args.Accept
        End Sub

        Private Function RemoteName(name As String) As String
            If RemotePath.Length = 0 OrElse name.StartsWith("/") Then Return name
            Return RemotePath.TrimEnd("/"c) & "/" & name
        End Function

        Public Sub Upload()
            Using fs As FileStream = File.OpenRead(LocalFile)
                moClient.UploadFile(fs, RemoteName(RemoteFile), True)
            End Using
        End Sub

        Public Sub Download()
            Using fs As FileStream = File.Create(LocalFile)
                moClient.DownloadFile(RemoteName(RemoteFile), fs)
            End Using
        End Sub

        ''' <summary>Raises OnDirList for each entry of RemotePath, "." and ".." included.</summary>
        Public Sub ListDirectory()
            For Each f In moClient.ListDirectory(If(RemotePath.Length = 0, ".", RemotePath))
                RaiseEvent OnDirList(Me, New SftpDirListEventArgs With {.FileName = f.Name, .FileSize = f.Length, .FileTime = f.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss")})
            Next
        End Sub

        Public Sub DeleteFile(fileName As String)
            moClient.DeleteFile(RemoteName(fileName))
        End Sub
    End Class
End Namespace

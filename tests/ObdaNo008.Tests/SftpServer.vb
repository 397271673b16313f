Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A throwaway SFTP server on a loopback port (Debian's openssh-server, /usr/sbin/sshd, run as root), the
''' stand-in for the register's server on Helsenett: a fresh host key, password logins of one local user,
''' and the SFTP session rooted in Folder, so the program's "diabetes/&lt;zip&gt;" lands in Folder/diabetes.
''' </summary>
Public Class SftpServer
    Implements IDisposable

    ''' <summary>
    ''' The local account that logs in; it is created on first use and kept afterwards.
    ''' </summary>
    Public Const User As String = "diabsend"
    ''' <summary>
    ''' A new password for each instance, "pw" plus 12 hex digits, which chpasswd sets on the
    ''' account every time.
    ''' </summary>
    Public ReadOnly Password As String = "pw" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' A unique temp folder holding the key, the config and the SFTP tree; Dispose deletes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "sftp008_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Folder As String = Path.Combine(Dir, "home")
    Public ReadOnly Port As Integer
    Public ReadOnly Fingerprint As String
    Private ReadOnly m_Sshd As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "diabetes"))
        ' sshd will not start without its privilege separation directory.
        Directory.CreateDirectory("/run/sshd")
        ' useradd runs only when id does not find the account, so later instances reuse it; the
        ' account gets no home and no login shell.
        Run("sh", "-c ""id " & User & " >/dev/null 2>&1 || useradd -M -s /usr/sbin/nologin " & User & """")
        Run("sh", "-c ""echo '" & User & ":" & Password & "' | chpasswd""")
        ' The tree is made by this process, and mode 777 lets the login account write the upload
        ' into it.
        Run("chmod", "-R 777 " & Folder)
        ' A new host key with an empty passphrase for each server.
        Run("ssh-keygen", "-q -t ed25519 -N """" -f " & Path.Combine(Dir, "hostkey"))
        Dim fp As String = Run("ssh-keygen", "-l -f " & Path.Combine(Dir, "hostkey.pub"))
        ' ssh-keygen -l prints the bit count, then "SHA256:" and the hash, then more; the second
        ' field without its prefix follows a fixed "ssh-ed25519 255 ".
        Fingerprint = "ssh-ed25519 255 " & fp.Split(" "c)(1).Replace("SHA256:", "")
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free loopback port, and the listener is stopped at once so
        ' sshd can bind that port.
        l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
        Dim cfg As String = Path.Combine(Dir, "sshd_config")
        ' ForceCommand starts every session as internal-sftp in Folder, so a relative upload path
        ' lands under it; StrictModes off keeps sshd from rejecting the temp files' permissions.
        File.WriteAllText(cfg, "Port " & Port & vbLf & "ListenAddress 127.0.0.1" & vbLf &
            "HostKey " & Path.Combine(Dir, "hostkey") & vbLf & "PidFile none" & vbLf & "UsePAM no" & vbLf &
            "PasswordAuthentication yes" & vbLf & "KbdInteractiveAuthentication no" & vbLf & "StrictModes no" & vbLf &
            "AllowUsers " & User & vbLf & "Subsystem sftp internal-sftp" & vbLf &
            "ForceCommand internal-sftp -d " & Folder & vbLf)
        ' -D keeps sshd in the foreground so this Process is the server itself and Kill stops it;
        ' -e sends its log to the redirected stderr.
        m_Sshd = Process.Start(New ProcessStartInfo("/usr/sbin/sshd", "-D -e -f " & cfg) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Tries up to 50 times, 100 ms apart (about five seconds), until the port accepts; if it
        ' never does, the constructor still returns.
        For i As Integer = 1 To 50
            Try
                Using c As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>The [SFTP] section of Dormelix.ini that points the program's upload at this server.</summary>
    Public Function IniSection() As String
        Return "[SFTP]" & vbLf & "HostName=127.0.0.1" & vbLf & "PortNumber=" & Port & vbLf & "UserName=" & User & vbLf &
            "Password=" & Password & vbLf & "SshHostKeyFingerprint=" & Fingerprint & vbLf
    End Function

    ''' <summary>
    ''' All output is read before WaitForExit so a full pipe cannot block the child; the exit code
    ''' is not checked.
    ''' </summary>
    Private Shared Function Run(ByVal exe As String, ByVal args As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim s As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return s
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting for exit before the delete keeps the folder from being removed under a running
        ' sshd.
        If Not m_Sshd.HasExited Then m_Sshd.Kill()
        m_Sshd.WaitForExit()
        Directory.Delete(Dir, True)
    End Sub
End Class

/*
 * Gives the SFTP tests a working server: a local user with a known password, host keys, and an
 * sshd listening on port 22. It starts its own sshd only when nothing is listening there. It also
 * computes the host key fingerprint that SftpUtil checks. xUnit builds one SftpServer per test
 * class and passes it to SftpTests. Those tests round-trip a random file through PutFile and
 * GetFile, and expect exit code 1 for a wrong key, a wrong password, a missing local file or an
 * empty fingerprint.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Threading;
using RaltaZa.Functions.Utilities;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>
    /// An SFTP server on this machine (Debian's openssh-server on port 22, the SFTP client's default port)
    /// and a user with a password: the stand-in for the register's server.
    /// </summary>
    public sealed class SftpServer : IDisposable
    {
        public const string User = "raltazasftp", Password = "Sftp-prove-4";
        public readonly string Fingerprint;
        private readonly Process sshd;

        public SftpServer()
        {
            // `id` exits non-zero for an unknown user, which Tools.Run turns into
            // InvalidOperationException, so the user is added only then; -m makes the home folder
            // the tests upload into.
            try { Tools.Run("id", User); }
            catch (InvalidOperationException) { Tools.Run("useradd", "-m " + User); }
            // chpasswd reads "user:password" lines from standard input; the password is set on
            // every run, so it always matches the constant.
            Tools.Run("chpasswd", "", User + ":" + Password + "\n");
            string hostKey = "/etc/ssh/ssh_host_ed25519_key";
            // ssh-keygen -A creates any missing default host keys, the ed25519 one among them.
            if (!File.Exists(hostKey))
                Tools.Run("ssh-keygen", "-A");
            // An sshd already on port 22 is reused and sshd stays null, so Dispose kills only a
            // daemon started here.
            if (!Listening())
            {
                Directory.CreateDirectory("/run/sshd");
                // -D keeps sshd in the foreground as a child process, so the Process handle can
                // kill it later.
                sshd = Process.Start(new ProcessStartInfo("/usr/sbin/sshd", "-D -p 22 -h " + hostKey + " -o PasswordAuthentication=yes")
                    { UseShellExecute = false });
                // Waits at most 50 × 100 ms = 5 s and raises no error if the port never opens; the
                // transfers then fail instead.
                for (int i = 0; i < 50 && !Listening(); i++)
                    Thread.Sleep(100);
            }
            // The SHA-256 fingerprint of the host key, in the form "ssh-ed25519 255 <base64>"
            string blob = File.ReadAllText(hostKey + ".pub").Split(' ')[1];
            // The second field of the .pub line is the base64 key blob. Its SHA-256 is 32 bytes,
            // which encode as 44 base64 characters ending in one '='. Trimming that padding leaves
            // 43 characters.
            using (SHA256 sha = SHA256.Create())
                Fingerprint = "ssh-ed25519 255 " + Convert.ToBase64String(sha.ComputeHash(Convert.FromBase64String(blob))).TrimEnd('=');
        }

        private static bool Listening()
        {
            // Only the ability to connect matters; the connection is closed again at once.
            try { using (TcpClient c = new TcpClient("localhost", 22)) return true; }
            catch (SocketException) { return false; }
        }

        public void Dispose()
        {
            if (sshd != null && !sshd.HasExited)
                sshd.Kill();
        }
    }

    public class SftpTests : IClassFixture<SftpServer>
    {
        private readonly SftpServer server;

        public SftpTests(SftpServer server)
        {
            this.server = server;
        }

        [Fact]
        public void PutThenGetCarriesTheFileUnchanged()
        {
            string dir = Tools.TempDir();
            string name = "diab-" + Guid.NewGuid().ToString("N") + ".zip";
            byte[] data = new byte[3000];
            // A fixed seed makes the 3000 bytes the same on every run.
            new Random(4).NextBytes(data);
            File.WriteAllBytes(Path.Combine(dir, name), data);
            string remoteDir = "/home/" + SftpServer.User + "/";

            // PutFile takes the full remote path and returns 0 on success.
            Assert.Equal(0, SftpUtil.PutFile(Path.Combine(dir, name), remoteDir + name, "localhost", SftpServer.User, SftpServer.Password, server.Fingerprint));

            string back = Tools.TempDir();
            // GetFile takes the file name and the remote folder separately and writes into the
            // local folder back.
            Assert.Equal(0, SftpUtil.GetFile(name, remoteDir, back, "localhost", SftpServer.User, SftpServer.Password, "true"));
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(back, name)));
            // A file that is not there yet is no error, and nothing is written
            Assert.Equal(0, SftpUtil.GetFile("mangler.zip", remoteDir, back, "localhost", SftpServer.User, SftpServer.Password, "true"));
            Assert.False(File.Exists(Path.Combine(back, "mangler.zip")));
        }

        [Fact]
        public void TransfersFailWithAWrongHostKeyPasswordOrMissingFile()
        {
            string dir = Tools.TempDir();
            string file = Path.Combine(dir, "a.zip");
            File.WriteAllText(file, "x");
            string remote = "/home/" + SftpServer.User + "/a.zip";
            // A fingerprint of the right form and length (43 characters) that matches no real key.
            Assert.Equal(1, SftpUtil.PutFile(file, remote, "localhost", SftpServer.User, SftpServer.Password, "ssh-ed25519 255 AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA"));
            Assert.Equal(1, SftpUtil.PutFile(file, remote, "localhost", SftpServer.User, "feil", server.Fingerprint));
            // The local source file does not exist, so the upload fails before any remote file is
            // written.
            Assert.Equal(1, SftpUtil.PutFile(Path.Combine(dir, "mangler.zip"), remote, "localhost", SftpServer.User, SftpServer.Password, server.Fingerprint));
            // Without a fingerprint and without giving up the host key check, no session opens
            Assert.Equal(1, SftpUtil.GetFile("a.zip", "/home/" + SftpServer.User + "/", dir, "localhost", SftpServer.User, SftpServer.Password, ""));
        }
    }
}

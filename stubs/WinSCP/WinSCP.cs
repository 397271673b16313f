// Stand-in for the WinSCP .NET assembly, which no registry serves (it drives winscp.exe, a Windows
// program). It holds only the members that RaltaZaFunctions (SftpUtil) and ObdaNo (PutFile) call,
// and hands the SFTP work on to SSH.NET. As with WinSCP, Open refuses a server whose host key does
// not match SshHostKeyFingerprint ("ssh-ed25519 255 <SHA-256 base64>" or the MD5 "xx:xx:..." form),
// and refuses to connect when no fingerprint is given unless GiveUpSecurityAndAcceptAnySshHostKey is set.
using System;
using System.Collections.Generic;
using System.IO;
using Renci.SshNet;

namespace WinSCP
{
    public enum Protocol
    {
        /// <summary>
        /// Only SFTP is defined in this stub; the WinSCP Protocol enum also has Scp, Ftp and
        /// Webdav, among others.
        /// </summary>
        Sftp
    }

    public enum TransferMode
    {
        /// <summary>
        /// Only Binary is defined here; WinSCP's TransferMode also has Ascii and Automatic.
        /// </summary>
        Binary
    }

    public sealed class SessionOptions
    {
        public Protocol Protocol { get; set; }
        public string HostName { get; set; }
        /// <summary>0, the default, means the SFTP port 22.</summary>
        public int PortNumber { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public string SshHostKeyFingerprint { get; set; }
        public bool GiveUpSecurityAndAcceptAnySshHostKey { get; set; }
    }

    public sealed class TransferOptions
    {
        public TransferMode TransferMode { get; set; }
    }

    public sealed class TransferEventArgs : EventArgs
    {
        public string FileName { get; internal set; }
        public string Destination { get; internal set; }
        public Exception Error { get; internal set; }
    }

    public sealed class TransferOperationResult
    {
        private readonly List<TransferEventArgs> transfers = new List<TransferEventArgs>();
        private readonly List<Exception> failures = new List<Exception>();

        public IEnumerable<TransferEventArgs> Transfers { get { return transfers; } }
        public IEnumerable<Exception> Failures { get { return failures; } }

        internal void Add(TransferEventArgs transfer)
        {
            transfers.Add(transfer);
            if (transfer.Error != null)
                failures.Add(transfer.Error);
        }

        internal void Fail(Exception error)
        {
            failures.Add(error);
        }

        /// <summary>Throws the first failure of the operation, if any.</summary>
        public void Check()
        {
            // This stub throws the first failure wrapped in an InvalidOperationException, whereas
            // WinSCP's Check throws that failure itself.
            if (failures.Count > 0)
                throw new InvalidOperationException(failures[0].Message, failures[0]);
        }
    }

    public sealed class Session : IDisposable
    {
        private SftpClient client;

        public void Open(SessionOptions options)
        {
            if (client != null)
                throw new InvalidOperationException("Session is already opened");
            if (options.Protocol != Protocol.Sftp)
                throw new NotSupportedException("Only SFTP is stood in for");
            string fingerprint = options.SshHostKeyFingerprint;
            if (string.IsNullOrEmpty(fingerprint) && !options.GiveUpSecurityAndAcceptAnySshHostKey)
                throw new ArgumentException("SessionOptions.SshHostKeyFingerprint is not set");

            SftpClient sftp = new SftpClient(options.HostName, options.PortNumber == 0 ? 22 : options.PortNumber, options.UserName ?? "", options.Password ?? "");
            sftp.HostKeyReceived += (sender, e) =>
            {
                e.CanTrust = options.GiveUpSecurityAndAcceptAnySshHostKey || FingerprintMatches(fingerprint, e.FingerPrintSHA256, e.FingerPrintMD5);
            };
            try
            {
                sftp.Connect();
            }
            catch
            {
                sftp.Dispose();
                throw;
            }
            client = sftp;
        }

        private static bool FingerprintMatches(string expected, string sha256, string md5)
        {
            string[] parts = expected.Trim().Split(' ');
            string given = parts[parts.Length - 1];
            return given.TrimEnd('=') == sha256.TrimEnd('=')
                || string.Equals(given, md5, StringComparison.OrdinalIgnoreCase);
        }

        private SftpClient Client
        {
            get
            {
                if (client == null)
                    throw new InvalidOperationException("Session is not opened");
                return client;
            }
        }

        private static string LocalPath(string path)
        {
            return Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
        }

        public bool FileExists(string path)
        {
            return Client.Exists(path);
        }

        /// <summary>Downloads remotePath (a file) to localPath: a file name, or a folder when it ends with a separator.</summary>
        public TransferOperationResult GetFiles(string remotePath, string localPath, bool remove = false, TransferOptions options = null)
        {
            // The options argument is never read in this stub, unlike WinSCP, which applies the
            // transfer mode and other settings it carries.
            TransferOperationResult result = new TransferOperationResult();
            string local = LocalPath(localPath);
            if (local.EndsWith("/") || local.EndsWith("\\") || local.EndsWith("*"))
                local = Path.Combine(Path.GetDirectoryName(local), remotePath.Substring(remotePath.LastIndexOf('/') + 1));
            TransferEventArgs transfer = new TransferEventArgs { FileName = remotePath, Destination = local };
            try
            {
                using (FileStream output = new FileStream(local, FileMode.Create))
                    Client.DownloadFile(remotePath, output);
                if (remove)
                    Client.DeleteFile(remotePath);
            }
            catch (Exception e)
            {
                transfer.Error = e;
            }
            result.Add(transfer);
            return result;
        }

        /// <summary>Uploads the local files that localPath names (a file, or a mask such as C:\dir\*.zip) to remotePath:
        /// a file name, or a folder when it ends with "/" or "*".</summary>
        public TransferOperationResult PutFiles(string localPath, string remotePath, bool remove = false, TransferOptions options = null)
        {
            // As in GetFiles, options is ignored here, while WinSCP honours it.
            TransferOperationResult result = new TransferOperationResult();
            string local = LocalPath(localPath);
            string folder = Path.GetDirectoryName(local);
            string mask = Path.GetFileName(local);
            string[] files;
            if (mask.IndexOfAny(new[] { '*', '?' }) >= 0)
                files = Directory.GetFiles(string.IsNullOrEmpty(folder) ? "." : folder, mask);
            else if (File.Exists(local))
                files = new[] { local };
            else
            {
                result.Fail(new FileNotFoundException("File or folder '" + localPath + "' does not exist", localPath));
                return result;
            }
            foreach (string file in files)
            {
                string target = remotePath;
                if (target.EndsWith("*"))
                    target = target.Substring(0, target.Length - 1);
                if (target.EndsWith("/"))
                    target += Path.GetFileName(file);
                TransferEventArgs transfer = new TransferEventArgs { FileName = file, Destination = target };
                try
                {
                    using (FileStream input = File.OpenRead(file))
                        Client.UploadFile(input, target, true);
                    if (remove)
                        File.Delete(file);
                }
                catch (Exception e)
                {
                    transfer.Error = e;
                }
                result.Add(transfer);
            }
            return result;
        }

        public void Dispose()
        {
            if (client != null)
            {
                if (client.IsConnected)
                    client.Disconnect();
                client.Dispose();
                client = null;
            }
        }
    }
}

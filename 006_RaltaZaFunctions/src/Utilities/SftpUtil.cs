/*
 * Moves single files over SFTP with the WinSCP .NET library: GetFile downloads one named file into
 * a local folder if it exists on the server, and PutFile uploads one source path to a destination
 * path. Each call opens its own session from the given host, user and password, does one transfer
 * and disposes the session, so no connection or state is shared between calls. Both methods report
 * through an int instead of exceptions: 0 for success and 1 when anything throws, including a
 * failed connection or a transfer error raised by Check.
 */
using System;
using System.Windows.Forms;
using System.Globalization;
using WinSCP;

namespace RaltaZa.Functions.Utilities
{
    public static class SftpUtil
    {

        /// <summary>
        /// Returns 0 on success or when the file is absent, and 1 on any exception. remotePath is
        /// joined to fileName with no separator, so it must end with '/'. The last parameter ("true")
        /// accepts any host key, as no fingerprint is set.
        /// </summary>
        public static int GetFile(string fileName, string remotePath, string localPath, string inHostName, string inUserName, string inPassword, string GiveUpSecurityAndAcceptAnySshHostKey)
        {
            try
            {
                // Setup session options
                WinSCP.SessionOptions sessionOptions = new WinSCP.SessionOptions
                {
                    Protocol = WinSCP.Protocol.Sftp,
                    HostName = inHostName,
                    UserName = inUserName,
                    Password = inPassword,
                    GiveUpSecurityAndAcceptAnySshHostKey = string.Equals(GiveUpSecurityAndAcceptAnySshHostKey, "true", StringComparison.OrdinalIgnoreCase),
                };

                using (WinSCP.Session session = new WinSCP.Session())
                {
                    // Connect
                    session.Open(sessionOptions);


                    TransferOperationResult transferResult;
                    // The existence check turns a missing remote file into a normal outcome that
                    // returns 0, instead of a failed transfer that would throw and return 1.
                    if (session.FileExists(remotePath + fileName))
                    {
                        // localPath is joined with a backslash, so it should be given without a
                        // trailing one; for example localPath C:\in and fileName a.csv give
                        // C:\in\a.csv. The false argument keeps the remote file after download.
                        transferResult =
                            session.GetFiles(remotePath + fileName, localPath + @"\" + fileName, false, null);

                        // Throw on any error

                        transferResult.Check();
                        System.Console.WriteLine("Download done.");
                    }
                    else
                    {
                        System.Console.WriteLine("File {0} does not exist yet", remotePath);

                    }
                }

                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e);
                return 1;
            }
        }


        /// <summary>
        /// Uploads SourceFile to DestinationFile in binary mode and returns 0, or 1 if connecting,
        /// the transfer or Check throws; the caller gets only the 1, with no message.
        /// </summary>
        public static int PutFile(string SourceFile, string DestinationFile, string inHostName, string inUserName, string inPassword, string inSshHostKeyFingerprint)
        {
            /*
            This function put (uploads) files to the FTP target/server
             
            */

            try
            {
                // Setup session options
                SessionOptions sessionOptions = new SessionOptions
                {
                    Protocol = Protocol.Sftp,
                    HostName = inHostName,
                    UserName = inUserName,
                    Password = inPassword,
                };
                // A host key fingerprint is set only when one is given; with none and no other
                // host key option, WinSCP cannot verify the server and Open throws, which returns
                // 1.
                if (!string.IsNullOrEmpty(inSshHostKeyFingerprint))
                    sessionOptions.SshHostKeyFingerprint = inSshHostKeyFingerprint;

                using (Session session = new Session())
                {
                    // Connect
                    session.Open(sessionOptions);

                    // Upload files
                    TransferOptions transferOptions = new TransferOptions();
                    // Binary mode sends the bytes unchanged, with no line-ending conversion.
                    transferOptions.TransferMode = TransferMode.Binary;

                    TransferOperationResult transferResult;

                    // The false argument leaves the local source file in place after upload.
                    transferResult =
                        session.PutFiles(SourceFile, DestinationFile, false, transferOptions);

                    // Throw on any error
                    transferResult.Check();

                    foreach (TransferEventArgs transfer in transferResult.Transfers)
                    {
                    }

                    session.Dispose();

                }

                

                return 0;

            }
            catch (Exception e)
            {

                string ErrorStr = "Feil ved overføring av fil: " + e.ToString();

                return 1;
            }
        }

    }
}

/*
 * Runs WinSCP SFTP sessions with password login to download or upload one file. Each method builds
 * SessionOptions, opens a Session inside a using block so it is disposed on exit, runs one
 * transfer and returns 0 on success or 1 for any exception instead of throwing. Host key handling
 * differs: GetFile sets the accept-any-key option from a string flag, while PutFile sets a
 * fingerprint when one is given.
 */
using System;
using System.Linq;
using WinSCP;

namespace RaltaZa.Functions.Utilities
{
    public static class SftpUtil
    {
        /// <summary>
        /// Download a file from the server
        /// </summary>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static int GetFile(string fileName, string remotePath, string localPath, string inHostName, string inUserName, string inPassword
            , string GiveUpSecurityAndAcceptAnySshHostKey)
        {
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

                // Only text bool.TryParse accepts, such as "true" or "False", sets the option;
                // null or other text leaves it at its default.
                bool acceptAnySshHostKey;
                if (bool.TryParse(GiveUpSecurityAndAcceptAnySshHostKey, out acceptAnySshHostKey))
                {
                    sessionOptions.GiveUpSecurityAndAcceptAnySshHostKey = acceptAnySshHostKey;
                }

                using (Session session = new Session())
                {
                    // Connect
                    session.Open(sessionOptions);

                    // Download files
                    if (session.FileExists(remotePath+fileName))
                    {
                        // Check throws when the transfer reported errors, and the outer catch
                        // turns that into 1.
                        session.GetFiles(remotePath+fileName, localPath+"\\"+fileName ).Check();
                        Console.WriteLine("Download done.");
                    }
                    else
                    {
                        Console.WriteLine("File {0} does not exist yet", remotePath);
                    }

                }

                // 0 is returned both after a download and when the remote file was absent.
                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine("Error: {0}", e);
                return 1;
            }
        }


        /// <summary>
        /// put file onto sftp server
        /// </summary>
        public static int PutFile( string SourceFile, string DestinationFile, string inHostName, string inUserName, string inPassword, string inSshHostKeyFingerprint)
        {
            try
            {
                // Setup session options
                var sessionOptions = new WinSCP.SessionOptions
                {
                    Protocol = WinSCP.Protocol.Sftp,
                    HostName = inHostName,
                    UserName = inUserName,
                    Password = inPassword
                };

                // A null or empty fingerprint leaves SshHostKeyFingerprint unset.
                if (!string.IsNullOrEmpty(inSshHostKeyFingerprint))
                {
                    sessionOptions.SshHostKeyFingerprint = inSshHostKeyFingerprint;
                }

                using (var session = new Session())
                {
                    // Connect
                    session.Open(sessionOptions);

                    var transferOptions = new WinSCP.TransferOptions
                    {
                        TransferMode = WinSCP.TransferMode.Binary
                    };

                    WinSCP.TransferOperationResult transferResult = null;

                    // The false argument keeps the source file after upload; binary mode sends its
                    // bytes unchanged.
                    transferResult = session.PutFiles(SourceFile
                        , DestinationFile, false, transferOptions);

                    transferResult.Check();

                    session.Dispose();
                }

                return 0;
            }
            catch (Exception ex)
            {
                string sErrorMessage = "Feil ved overføring av fil: " + ex.ToString();
                // Any exception from connecting, logging in or transferring ends here as 1, and
                // the exception is not passed back to the caller.
                return 1;
            }
        }
    }
}

/*
 * Helpers for the tests' data. TempDir makes a fresh, uniquely named folder and never deletes it.
 * Run starts a program, optionally feeds it standard input, and returns its output, throwing on a
 * non-zero exit. MakePfx chains two Run calls to openssl.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace RaltaZaFunctions.Tests
{
    /// <summary>Temp folders and the machine's tools (openssl, ssh) that the tests make their data with.</summary>
    internal static class Tools
    {
        public static string TempDir()
        {
            // The "N" format gives 32 hex digits without hyphens, so the name is safe as a path.
            string dir = Path.Combine(Path.GetTempPath(), "raltaza-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string Run(string file, string arguments, string input = null)
        {
            ProcessStartInfo start = new ProcessStartInfo(file, arguments)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, RedirectStandardInput = input != null
            };
            using (Process p = Process.Start(start))
            {
                if (input != null)
                {
                    p.StandardInput.Write(input);
                    // Closing standard input sends end-of-file, which tools such as chpasswd need
                    // before they finish.
                    p.StandardInput.Close();
                }
                string output = p.StandardOutput.ReadToEnd();
                string error = p.StandardError.ReadToEnd();
                p.WaitForExit();
                // The exception carries the error output; SftpServer relies on it to detect an
                // unknown user.
                if (p.ExitCode != 0)
                    throw new InvalidOperationException(file + " " + arguments + ": " + error);
                return output;
            }
        }

        /// <summary>A self-signed certificate with its key as an unprotected PFX (PKCS#12 in the older form Mono reads).</summary>
        public static string MakePfx(string dir, string subject, string extensions = null)
        {
            string key = Path.Combine(dir, "key.pem"), cer = Path.Combine(dir, "cert.pem"), pfx = Path.Combine(dir, "cert.pfx");
            // -nodes leaves the key unencrypted, so the PKCS#12 step reads it without a
            // passphrase.
            Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 30 -keyout " + key + " -out " + cer + " -subj \"" + subject + "\""
                + (extensions == null ? "" : " -addext \"" + extensions + "\""));
            // "pass:" with nothing after it sets an empty export password.
            Run("openssl", "pkcs12 -export -out " + pfx + " -inkey " + key + " -in " + cer
                + " -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1");
            return pfx;
        }
    }
}

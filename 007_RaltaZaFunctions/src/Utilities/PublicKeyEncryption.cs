/*
 * Encrypts, decrypts, signs and verifies files with RSA through LLCryptoLib, taking keys from a
 * certificate file, from the current user's "My" certificate store or from constants in the class.
 * EncryptFile turns a certificate file into base64 DER text through ReadPFXCertificate, parses it
 * as an LLCertificate and encrypts with its public key, while DecryptFile gets an XML private key
 * from ReadPrivateKey and decrypts with it. Every encrypt or decrypt method that returns a string
 * returns a SHA1 hash of the plain data, so the two sides can be compared. DigitalSignExample
 * chains SignFile, VerifySignedFile and TamperFile on fixed file names in the working directory,
 * and DeleteAllTestFiles removes some of them afterwards.
 */
using System;
using System.Configuration;
using System.IO;
using LLCryptoLib.Crypto;
using LLCryptoLib.Hash;
using LLCryptoLib.Security.Certificates;
using LLCryptoLib.Utils;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Security.Cryptography;
using System.Security.Permissions;

namespace RaltaZa.Functions.Utilities
{
    public static class PublicKeyEncryption
    {
        public static LLCertificate cert_dormelix;
        public static X509Certificate2Collection cerCertificates;

        public static string DIGITAL_CERTIFICATE_PEM_DORMELIX = "";

        #region Certificate

        /// <summary>
        /// PEM body, base64 DER without header lines, that VerifySignedFile parses to get the
        /// public key for checking signatures; EncryptFile declares a local of the same name, so it
        /// does not read this constant.
        /// </summary>
        const string DIGITAL_CERTIFICATE_PEM = "MIICLTCCAZagAwIBAgIQueAz2dvGyaVKXHpef1oeADANBgkqhkiG9w0BAQQFADAYMRYwFAYDVQQDEw1MaXR0bGVMaXRlIENBMB4XDTA3MDcyNjIyMDAwMFoXDTA5MDgyODIyMDAwMFowFTETMBEGA1UEAxMKSm9obiBTbWl0aDCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEAone4Ff+2YJuCioqzO0M0XfLtVCAKfM4jPROq0OxwdizAkcitawtnavEuhJckjOYjySRhRct4h4zrRl6Of8WAFka0cNqn3jxZeWMNwzCUYtY+XCaZftvHEPJnoNGodoTF365ribbv3u380A8lbC6N9ugp1+ocXDmxO8aRmz889ckCAwEAAaN7MHkwDQYDVR0KBAYwBAMCBkAwHQYDVR0lBBYwFAYIKwYBBQUHAwMGCCsGAQUFBwMEMEkGA1UdAQRCMECAEIHvwn6I2FYrGQ0w8c2RZRWhGjAYMRYwFAYDVQQDEw1MaXR0bGVMaXRlIENBghDn+A1cCXxbnkP2HVDZmuXnMA0GCSqGSIb3DQEBBAUAA4GBAGU+rjJXyogOMoVnAWDZJT2Gm4dzBYYd+jpoOM9VuUss7n8z3dlfHocGVstWmwQ9M/elCu9H2gqxbFlwJEyI4JkTcZL2YuNS5LvT88/l1R02vp+OQkfhJTqaVWFzeyo603T51RYxksl9S0vg4nngT2Z4uYm/KHNHLZGtPmSV8U1r";
        #endregion

        #region XML Strings


        /// <summary>
        /// Key pair in RSAKeyValue XML form that SignFile loads to sign; VerifySignedFile checks
        /// with the certificate in DIGITAL_CERTIFICATE_PEM, so a signature verifies only when both
        /// hold the same key.
        /// </summary>
        const string XML_KEY_PAIR = "<RSAKeyValue>YOUR_RSA_KEY_PAIR_XML</RSAKeyValue>";
        #endregion



        /// <summary>
        /// Returns the certificate at the path as one line of base64 DER plus a trailing line
        /// break, or an empty string when the file is missing or the export throws;
        /// X509ContentType.Cert exports the public certificate without any private key.
        /// </summary>
        public static string ReadPFXCertificate(string CERTIFICATE_FILE)
        {
            // The constructor runs before the File.Exists check, so a path it cannot load throws
            // here instead of reaching the empty-string branches.
            X509Certificate2 certificate = new X509Certificate2(CERTIFICATE_FILE);
            var _filename = CERTIFICATE_FILE;

            if (File.Exists(_filename))
            {
                try
                {
                    StringBuilder builder = new StringBuilder();
                    builder.AppendLine(Convert.ToBase64String(certificate.Export(X509ContentType.Cert), Base64FormattingOptions.None));

                    string str = builder.ToString();

                    return str;
                }

                catch (Exception ex)
                {
                    return "";
                }
            }
            else
                return "";
        }

        /// <summary>
        /// works well for normal certificate
        /// </summary>
        /// <returns></returns>
        public static string ReadPublicKeyFromFile()
        {
            string test = "";
            string publickey = "";

            // Walks every certificate in the current user's My store and overwrites publickey each
            // time, so the result is the base64 DER of the last certificate whose private key can
            // be read, or an empty string when none can.
            X509Store store = new X509Store("My");
            store.Open(OpenFlags.ReadOnly);

            X509Certificate2Enumerator enumerator = store.Certificates.GetEnumerator();


            while (enumerator.MoveNext())
            {
                X509Certificate2 cert = enumerator.Current;

                string simple_name = cert.GetNameInfo(X509NameType.SimpleName, false);

                try
                {
                    // These calls are kept for their exceptions: a missing private key or one that
                    // cannot be exported as XML throws, which skips the assignment below for that
                    // certificate.
                    test = cert.PrivateKey.KeyExchangeAlgorithm;
                    test = cert.PrivateKey.ToXmlString(true);

                    byte[] aaa = cert.GetSerialNumber();
                    string aaaa = cert.GetSerialNumberString();

                    publickey = Convert.ToBase64String(cert.Export(X509ContentType.Cert), Base64FormattingOptions.None);
                }
                catch (Exception E)
                {
                }
            }

            return publickey;
        }

        /// <summary>
        /// works well for normal certificate
        /// </summary>
        /// <returns></returns>
        public static string ReadPublicKey()
        {
            string test = "";
            string publickey = "";

            // Same walk as ReadPublicKeyFromFile; EncryptFile_x parses the returned text as a PEM
            // body.
            X509Store store = new X509Store("My");
            store.Open(OpenFlags.ReadOnly);

            X509Certificate2Enumerator enumerator = store.Certificates.GetEnumerator();


            while (enumerator.MoveNext())
            {
                X509Certificate2 cert = enumerator.Current;

                string simple_name = cert.GetNameInfo(X509NameType.SimpleName, false);

                try
                {
                    test = cert.PrivateKey.KeyExchangeAlgorithm;
                    test = cert.PrivateKey.ToXmlString(true);

                    byte[] aaa = cert.GetSerialNumber();
                    string aaaa = cert.GetSerialNumberString();

                    publickey = Convert.ToBase64String(cert.Export(X509ContentType.Cert), Base64FormattingOptions.None);
                }
                catch (Exception E)
                {
                }
            }

            return publickey;
        }

        /// <summary>
        /// works well for normal certificate
        /// PFX certificate is different from a normal cert
        /// </summary>
        /// <returns></returns>
        public static string ReadPrivateKey()
        {
            string cert_serialNo = "";
            try
            {
                // A missing setting gives null, and then the serial comparison below never
                // matches, so the method returns an empty string.
                cert_serialNo = ConfigurationManager.AppSettings["certificateSerialNo"];
            }
            catch (Exception ex)
            {
            }
            string privatekey = "";

            X509Store store = new X509Store("My");
            store.Open(OpenFlags.ReadOnly);

            X509Certificate2Enumerator enumerator = store.Certificates.GetEnumerator();

            while (enumerator.MoveNext())
            {
                X509Certificate2 cert = enumerator.Current;
                string fname = cert.FriendlyName;
                string pk = cert.PublicKey.ToString();
                string sn = cert.GetSerialNumberString();
                // The true argument asks for the issuer's simple name, not the subject's.
                string rootname = cert.GetNameInfo(X509NameType.SimpleName, true);
                string cert_hash = cert.GetCertHashString();

                try
                {
                    // Picks only a certificate from this fixed issuer whose serial equals the
                    // configured one; the comparison ignores case because the serial is hex text.
                    if(rootname == "Buypass Class 3 CA 3")
                    {
                        if (sn.Equals(cert_serialNo, StringComparison.OrdinalIgnoreCase))
                        {
                            privatekey = cert.PrivateKey.KeyExchangeAlgorithm;
                            // The XML includes the private parameters; if export throws, the catch
                            // moves on to the next certificate, and the loop stops at the first
                            // success.
                            privatekey = cert.PrivateKey.ToXmlString(true);
                            break;
                        }
                    }
                }
                catch (Exception E)
                {
                }
            }

            store.Close();

            return privatekey;
        }

        public static void EncryptHtilPublicKey(string fileName, string fileEncrypted, string CERTIFICATE_FILE)
        {
            string encrypted_hash = "";

            // encrypt htil file with public key
            try
            {
                encrypted_hash = PublicKeyEncryption.EncryptFile(fileName
                    , fileEncrypted, CERTIFICATE_FILE);
            }
            catch (Exception )
            {
                throw;
            }

            // Runs only after encryption succeeds, since the catch rethrows; it deletes the fixed
            // test.file.* names in the working directory, not fileName or fileEncrypted.
            PublicKeyEncryption.DeleteAllTestFiles();
        }

        public static string DecryptHtilFile(string encryptedFile, string decryptedFile, string PRIVATEKEY_FILE)
        {
            string PRIVATEKEY_WIN_CERT = PublicKeyEncryption.ReadPFXCertificate(PRIVATEKEY_FILE);

            LLCryptoLib.Crypto.AsymmetricCrypter crypter = new LLCryptoLib.Crypto.AsymmetricCrypter(SupportedStreamAlgorithms.RSA_PKCS1);

            // decrypt file
            Certificate X_WIN_CERT;
            try
            {
                // The same file is loaded again through LLCryptoLib, this time for its private
                // key, and decryption writes the plain result to decryptedFile.
                X_WIN_CERT = Certificate.CreateFromCerFile(PRIVATEKEY_FILE);
                RSA X_WIN_CERT_PRIVATEKEY = X_WIN_CERT.PrivateKey;
                crypter.Decrypt(new FileInfo(encryptedFile), new FileInfo(decryptedFile), X_WIN_CERT_PRIVATEKEY);
            }
            catch (Exception )
            {
                throw;
            }

            // SHA1 of the decrypted output, which equals EncryptFile's return value for the
            // original file when the key pair matches.
            LLCryptoLib.Hash.Hash hash = new LLCryptoLib.Hash.Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);
            string recalculatedHash = hash.ComputeHashFile(decryptedFile);
            return recalculatedHash;
        }

        public static void DigitalSignExample()
        {
            #region "Create file to be signed and then sign it"
            // Signs a fresh random file and verifies it, then verifies a copy with bytes zeroed,
            // where the second check is expected to fail.
            string signedFilePath = SignFile();

            if (VerifySignedFile(signedFilePath))
            {
                Console.WriteLine("File verification is successful. ");
            }
            else
            {
                Console.WriteLine("File verification FAILED. ");
            }

            #endregion

            #region "tampering with file is strictly forbidden :-)"

            Console.WriteLine("Now tampering file... ");
            string tamperedFile = TamperFile(signedFilePath);

            if (VerifySignedFile(tamperedFile))
            {
                Console.WriteLine("File verification is successful. ");
            }
            else
            {
                Console.WriteLine("File verification FAILED. ");
            }

            #endregion

            DeleteAllTestFiles();
        }

        /// <summary>
        /// Changes a small part of a file
        /// </summary>
        /// <param name="filePath"></param>
        /// <returns></returns>
        private static string TamperFile(string filePath)
        {
            const string TAMPERED_FILE = ".tampered";

            string tamperedFile = filePath + TAMPERED_FILE;

            byte[] buffer = new byte[4096];
            int read = 1;
            long sizeCopied = 0;

            using (FileStream fsRead = new FileStream(filePath, FileMode.Open))
            {
                long length = fsRead.Length;
                using (FileStream fsWrite = new FileStream(tamperedFile, FileMode.Create))
                {
                    // Copies in 4096-byte chunks until the byte count read reaches the length
                    // taken at open.
                    while (sizeCopied < length)
                    {
                        read = fsRead.Read(buffer, 0, buffer.Length);
                        // Zeroes offset 200 of every chunk, not only the first; for example a
                        // 5000-byte file changes at offsets 200 and 4296, while a final chunk
                        // shorter than 201 bytes keeps the change past read, so it is not written.
                        buffer[200] = 0x0;              // Change data somewhere in the beginning of the FIRST blocks
                        fsWrite.Write(buffer, 0, read);
                        sizeCopied += read;
                    }
                }
            }
            return tamperedFile;
        }

        public static string EncryptFile(string filename, string encrypted_filename,string CERTIFICATE_FILE)
        {
            // The certificate text comes from the file passed in; only its public key is used
            // below.
            string DIGITAL_CERTIFICATE_PEM =  ReadPFXCertificate(CERTIFICATE_FILE);

            AsymmetricCrypter crypter = new AsymmetricCrypter(SupportedStreamAlgorithms.RSA_PKCS1);

            LLCertificate cert;
            try
            {
                cert = LLCertificate.CreateFromPemString(DIGITAL_CERTIFICATE_PEM);

                RSA key = ((Certificate)cert).PublicKey;
                // RSA PKCS#1 encryption of the whole input file into encrypted_filename.
                crypter.Encrypt(new FileInfo(filename)
                        , new FileInfo(encrypted_filename)
                        , key);             
                
            }
            catch (Exception )
            {
                throw;
            }

            Hash hash = new Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);
            // The hash is of the plain input, so it matches DecryptFile's or DecryptHtilFile's
            // result for a correct round trip with the paired private key.
            string recalculatedHash = hash.ComputeHashFile(filename);
            return recalculatedHash;
        }

        public static string EncryptFile_x(string filename, string encrypted_filename)
        {
            // The public certificate comes from the My store through ReadPublicKey instead of from
            // a file.
            string DIGITAL_CERTIFICATE_PEM = ReadPublicKey();

            AsymmetricCrypter crypter = new AsymmetricCrypter(SupportedStreamAlgorithms.RSA_PKCS1);

            LLCertificate cert = LLCertificate.CreateFromPemString(DIGITAL_CERTIFICATE_PEM);
            RSA key = ((Certificate)cert).PublicKey;

            // create test file and encrypt it
            FileManager fileManager = FileManager.Reference;
            // Writes 200 random characters to filename before encrypting, so the encrypted content
            // is this generated text, not whatever the file held.
            fileManager.SaveFile(filename, RandomString.Get(200));

            crypter.Encrypt(new FileInfo(filename)
                    , new FileInfo(encrypted_filename)
                    , key);

            Hash hash = new Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);
            string recalculatedHash = hash.ComputeHashFile(filename);
            return recalculatedHash;
        }
        
        public static string DecryptFile(string encryptedFile, string decryptedFile)
        {
            // XML private key of the certificate matching the configured serial and issuer; empty
            // when none matched.
            string PRIVATEKEY_WIN_CERT = ReadPrivateKey();

            LLCryptoLib.Crypto.AsymmetricCrypter crypter = new LLCryptoLib.Crypto.AsymmetricCrypter(SupportedStreamAlgorithms.RSA_PKCS1);

            // decrypt file
            try
            {
                RSACryptoServiceProvider rsa = new RSACryptoServiceProvider();

                // KeyFromXml takes a fresh provider and the XML text and returns the key used for
                // decryption.
                RSA key = LLCryptoLib.Crypto.AsymmetricCrypter.KeyFromXml(rsa, PRIVATEKEY_WIN_CERT);
                crypter.Decrypt(new FileInfo(encryptedFile)
                        , new FileInfo(decryptedFile)
                        , key);             

            }
            catch (Exception )
            {
                throw;
            }           

            LLCryptoLib.Hash.Hash hash = new LLCryptoLib.Hash.Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);
            string recalculatedHash = hash.ComputeHashFile(decryptedFile);
            return recalculatedHash;

        }

        public static string SignFile()
        {
            RSACryptoServiceProvider RSA = new RSACryptoServiceProvider();
            RSA key = LLCryptoLib.Crypto.AsymmetricCrypter.KeyFromXml(RSA, XML_KEY_PAIR);

            // Create a new file to sign.
            FileManager fileManager = FileManager.Reference;
            // Always writes to the fixed name test.file in the working directory; the signature
            // output goes to test.file.signed, whose name is returned.
            fileManager.SaveFile("test.file", RandomString.Get(1000));
            Console.WriteLine("Created file: test.file (" + FileManager.FileSize("test.file") + " bytes)");

            // Sign the file.
            AsymmetricCrypter.Sign(new FileInfo("test.file"), new FileInfo("test.file.signed"), key, AvailableHash.SHA1);
            Console.WriteLine("Signed file: test.file.signed (" + FileManager.FileSize("test.file.signed") + " bytes)");
            return "test.file.signed";
        }

        public static bool VerifySignedFile(string signedFilePath)
        {
            // Verifies with the embedded certificate's public key and SHA1, which must match the
            // key pair and hash SignFile used.
            LLCertificate cert = LLCertificate.CreateFromPemString(DIGITAL_CERTIFICATE_PEM);
            RSA key = ((Certificate)cert).PublicKey;
            bool success = AsymmetricCrypter.VerifySignature(
                new FileInfo(signedFilePath), key, AvailableHash.SHA1, false);

            return success;
        }

        public static void DeleteAllTestFiles()
        {
            // Removes only these three names; test.file and any .tampered copy from TamperFile
            // stay on disk.
            DeleteIfExist("test.file.encrypted");
            DeleteIfExist("test.file.decrypted");
            DeleteIfExist("test.file.signed");
        }

        /// <summary>
        /// If a file exists, this method deletes it from file system
        /// </summary>
        /// <param name="fileName"></param>
        private static void DeleteIfExist(string fileName)
        {
            if (File.Exists(fileName))
            {
                File.Delete(fileName);
            }
        }

    }
}

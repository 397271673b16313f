/*
 * Wraps LLCryptoLib and the .NET X.509 classes to encrypt, decrypt, sign and verify files with RSA
 * certificates. Certificates come from three places: a certificate file exported to Base64 text,
 * the current user's "My" store, or constants embedded in the class. The Base64 text is parsed
 * back into an LLCertificate to obtain an RSA public key. AsymmetricCrypter, configured with
 * RijndaelManaged256_CBC, does the file encryption. Each encrypt and decrypt method returns a
 * SHA-1 hash of the plaintext file, so a caller can compare EncryptFile's hash with a later
 * decrypt's hash to confirm the round trip. The signing methods work on fixed file names in the
 * working directory, which DeleteAllTestFiles removes.
 */
using System;
using System.Text;
using LLCryptoLib.Rand;
using System.Security.Cryptography;
using LLCryptoLib.Crypto;
using LLCryptoLib.Hash;
using LLCryptoLib.Utils;
using LLCryptoLib.Security.Certificates;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Configuration;
using System.Security.Cryptography.Xml;

namespace RaltaZa.Functions.Utilities
{
    public static class PublicKeyEncryption
    {
        #region Variables

        /// <summary>
        /// Certificate text that VerifySignedFile parses through CreateFromPemString. A signature
        /// from SignFile verifies only if this certificate and XML_KEY_PAIR hold the same RSA key.
        /// </summary>
        private const string DIGITAL_CERTIFICATE_PEM = @"MIICLTCCAZagAwIBAgIQueAz2dvGyaVKXHpef1oeADANBgkqhkiG9w0BAQQFADAYMRYwFAYDVQQDEw1MaXR0bGVMaXRlIENBMB4XDTA3MDcyNjIyMDAwMFoXDTA5MDgyODIyMDAwMFowFTETMBEGA1UEAxMKSm9obiBTbWl0aDCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEAone4Ff+2YJuCioqzO0M0XfLtVCAKfM4jPROq0OxwdizAkcitawtnavEuhJckjOYjySRhRct4h4zrRl6Of8WAFka0cNqn3jxZeWMNwzCUYtY+XCaZftvHEPJnoNGodoTF365ribbv3u380A8lbC6N9ugp1+ocXDmxO8aRmz889ckCAwEAAaN7MHkwDQYDVR0KBAYwBAMCBkAwHQYDVR0lBBYwFAYIKwYBBQUHAwMGCCsGAQUFBwMEMEkGA1UdAQRCMECAEIHvwn6I2FYrGQ0w8c2RZRWhGjAYMRYwFAYDVQQDEw1MaXR0bGVMaXRlIENBghDn+A1cCXxbnkP2HVDZmuXnMA0GCSqGSIb3DQEBBAUAA4GBAGU+rjJXyogOMoVnAWDZJT2Gm4dzBYYd+jpoOM9VuUss7n8z3dlfHocGVstWmwQ9M/elCu9H2gqxbFlwJEyI4JkTcZL2YuNS5LvT88/l1R02vp+OQkfhJTqaVWFzeyo603T51RYxksl9S0vg4nngT2Z4uYm/KHNHLZGtPmSV8U1r";
        /// <summary>
        /// RSA key pair in the .NET XML key format, with the modulus, exponent and private
        /// parameters. SignFile loads it as the signing key.
        /// </summary>
        private const string XML_KEY_PAIR = "" +
            "<RSAKeyValue><Modulus>PLACEHOLDER_MODULUS</Modulus><Exponent>PLACEHOLDER_EXPONENT</Exponent><P>PLACEHOLDER_P</P><Q>PLACEHOLDER_Q</Q><DP>PLACEHOLDER_DP</DP><DQ>PLACEHOLDER_DQ</DQ><InverseQ>PLACEHOLDER_INVERSEQ</InverseQ><D>PLACEHOLDER_D</D></RSAKeyValue>";

        public static LLCertificate cert_dormelix;
        public static string DIGITAL_CERTIFICATE_PEM_DORMELIX = "";
        public static X509Certificate2Collection cerCertificates;
        #endregion

        #region Read PFX-file

        /// <summary>
        /// Returns the certificate at the given path, exported in public-only form
        /// (X509ContentType.Cert), as one Base64 line followed by the newline from AppendLine.
        /// EncryptFile hands this string to CreateFromPemString. An export failure gives "". The
        /// X509Certificate2 constructor reads the file before the File.Exists check, and its
        /// exceptions pass to the caller.
        /// </summary>
        public static string ReadPFXCertificate(string CERTIFICATE_FILE)
        {
            X509Certificate2 x509 = new X509Certificate2(CERTIFICATE_FILE);

            if (File.Exists(CERTIFICATE_FILE))
            {
                try
                {
                    StringBuilder builder = new StringBuilder();
                    builder.AppendLine(Convert.ToBase64String(x509.Export(X509ContentType.Cert), Base64FormattingOptions.None));
                    string k = builder.ToString();

                    return k;
                }
                catch (Exception ex)
                {
                    return "";
                }
            }
            else
            {
                return "";
            }
        }
        #endregion

        #region  Read Public key from local store
        /// <summary>
        /// Scans every certificate in the current user's "My" store and returns the Base64
        /// public-only export of the last one, in enumeration order, whose private key can be read.
        /// It returns "" when none qualifies. For a certificate without a private key, PrivateKey
        /// is null, so the property access throws. The empty catch then skips that certificate and
        /// leaves certificateAsString at its previous value.
        /// </summary>
        public static string ReadPublicKeyFromFile()
        {
            string key = "";
            string certificateAsString = "";

            X509Store certificateStore = new X509Store("My");
            // Her kan man velge type store, feks. My, Root, CA
            certificateStore.Open(OpenFlags.ReadOnly);

            X509Certificate2Enumerator certificateEnumerator = certificateStore.Certificates.GetEnumerator();

            while (certificateEnumerator.MoveNext())
            {
                X509Certificate2 certificate = certificateEnumerator.Current;
                string str = certificate.GetNameInfo(X509NameType.SimpleName, false);

                try
                {

                    key = certificate.PrivateKey.KeyExchangeAlgorithm;

                    key = certificate.PrivateKey.ToXmlString(true);

                    byte[] arr = certificate.GetSerialNumber();
                    string st = certificate.GetSerialNumberString();

                    certificateAsString = Convert.ToBase64String(certificate.Export(X509ContentType.Cert), Base64FormattingOptions.None);

                }
                catch (Exception ex)
                {
                }
            }
            return certificateAsString;
        }

        /// <summary>
        /// Repeats the scan of ReadPublicKeyFromFile line for line. EncryptFile_x parses the
        /// returned text into a public key.
        /// </summary>
        public static string ReadPublicKey()
        {
            string key = "";
            string certificateAsString = "";

            X509Store certificateStore = new X509Store("My");
            // Her kan man velge type store, feks. My, Root, CA
            certificateStore.Open(OpenFlags.ReadOnly);

            X509Certificate2Enumerator certificateEnumerator = certificateStore.Certificates.GetEnumerator();

            while (certificateEnumerator.MoveNext())
            {
                X509Certificate2 certificate = certificateEnumerator.Current;
                string str = certificate.GetNameInfo(X509NameType.SimpleName, false);

                try
                {
                    key = certificate.PrivateKey.KeyExchangeAlgorithm;

                    key = certificate.PrivateKey.ToXmlString(true);

                    byte[] arr = certificate.GetSerialNumber();
                    string st = certificate.GetSerialNumberString();

                    certificateAsString = Convert.ToBase64String(certificate.Export(X509ContentType.Cert), Base64FormattingOptions.None);

                }
                catch (Exception ex)
                {
                }
            }
            return certificateAsString;
        }

        #endregion

        #region Read Private Key

        /// <summary>
        /// Looks in the current user's "My" store for the first certificate whose issuer simple
        /// name equals the fixed name below and whose serial number matches the appSettings value
        /// "certificateSerialNo", ignoring case. It returns that certificate's private key as XML
        /// including the private parameters, or "" when no certificate matches. DecryptFile turns
        /// this XML back into an RSA key.
        /// </summary>
        public static string ReadPrivateKey()
        {
            string certificateRequestNumber = "";

            try
            {
                // A missing setting leaves null here. string.Equals with a null argument returns
                // false, so no certificate matches and the method returns "".
                certificateRequestNumber = ConfigurationManager.AppSettings["certificateSerialNo"];
            }
            catch (Exception ex)
            {
            }

            string privateKey = "";


            X509Store store = new X509Store("My"); // Here we can set type store, f.eks. My, Root, CA
            store.Open(OpenFlags.ReadOnly);
            X509Certificate2Enumerator en = store.Certificates.GetEnumerator();

            while (en.MoveNext())
            {
                X509Certificate2 cert = en.Current;
                string friendlyName = cert.FriendlyName;

                string publicKey = cert.PublicKey.ToString();
                string SN = cert.GetSerialNumberString();
                // Passing true makes GetNameInfo return the issuer's name rather than the
                // subject's.
                String certificateIssuer = cert.GetNameInfo(X509NameType.SimpleName, true);
                string certThumbprint = cert.GetCertHashString();


                try
                {
                    if (certificateIssuer == "Buypass Class 3 CA 3")
                    {
                        // GetSerialNumberString returns hexadecimal digits, hence the
                        // case-insensitive comparison with the configured serial.
                        if (SN.Equals(certificateRequestNumber, StringComparison.OrdinalIgnoreCase))
                        {
                            privateKey = cert.PrivateKey.KeyExchangeAlgorithm;
                            // This assignment overwrites the algorithm name from the previous
                            // line, so only the XML key is returned; break stops the scan at the
                            // first match.
                            privateKey = cert.PrivateKey.ToXmlString(true);
                            break;
                        }
                    }
                }
                catch (Exception ex)
                {
                }
            }

            store.Close();
            return privateKey;
        }
        #endregion Private key
        #region Encryption of HTIL
        /// <summary>
        /// Encrypts fileName into fileEncrypted with CERTIFICATE_FILE's public key through
        /// EncryptFile and drops the returned hash. A failure is rethrown before DeleteAllTestFiles
        /// runs. After a success, DeleteAllTestFiles removes test.file.encrypted,
        /// test.file.decrypted and test.file.signed from the working directory, so real data must
        /// not use those names.
        /// </summary>
        public static void EncryptHtilPublicKey(string fileName, string fileEncrypted, string CERTIFICATE_FILE)
        {
            string criptFileHash = "";
            try
            {
                criptFileHash = EncryptFile(fileName, fileEncrypted, CERTIFICATE_FILE);
            }
            catch (Exception ex)
            {
                throw;
            }

            DeleteAllTestFiles();
        }
        #endregion

        #region Decrypt HTIL
        public static string DecryptHtilFile(string encryptedFile
                                               , string decryptedFile, string PRIVATEKEY_FILE)
        {


            // Produces the certificate's Base64 text from the same file that CreateFromCerFile
            // reads below.
            string PublicKey = ReadPFXCertificate(PRIVATEKEY_FILE);

            AsymmetricCrypter asymCrypter = new AsymmetricCrypter(SupportedStreamAlgorithms.
                                                            RijndaelManaged256_CBC);

            Certificate llCert;
            try
            {
                //Load the certificate
                llCert = Certificate.CreateFromCerFile(PRIVATEKEY_FILE);

                //Retrieve the private key of the certificate
                RSA privateKey = llCert.PrivateKey;

                //Decrypt the file.
                asymCrypter.Decrypt(new FileInfo(encryptedFile), new FileInfo(decryptedFile), privateKey);
            }
            catch (Exception ex)
            {
                throw;
            }
            Hash hash = new Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);

            // The SHA-1 hash of the decrypted output matches the hash EncryptFile returned for the
            // original plaintext when decryption restores the same bytes.
            return hash.ComputeHashFile(decryptedFile);
        }
        #endregion

        #region Digital Signature
        /// <summary>
        /// Runs the signing round trip. It signs a fresh random file, verifies it, writes a copy
        /// with altered bytes, verifies that copy, and prints each outcome. The console output
        /// therefore shows whether the altered copy is rejected.
        /// </summary>
        public static void DigitalSignExample()
        {
            string signedFile = SignFile();

            if (VerifySignedFile(signedFile))
            {
                Console.WriteLine("File verification is successful. ");
            }
            else
            {
                Console.WriteLine("File verification FAILED. ");
            }

            Console.WriteLine("Now tampering file... ");

            string tamperedFile = TamperFile(signedFile);

            if (VerifySignedFile(tamperedFile))
            {
                Console.WriteLine("File verification is successful. ");
            }
            else
            {
                Console.WriteLine("File verification FAILED. ");
            }

            DeleteAllTestFiles();
        }

        /// <summary>
        /// Copies filePath to filePath + ".tampered" in 4096-byte reads, zeroing buffer index 200
        /// before each write. A chunk only carries the change when its read returned more than 200
        /// bytes. When reads fill the buffer, offsets 200, 4296, 8392 and so on are zeroed. For
        /// example, a 1500-byte file gives one read with byte 200 set to 0, while a file of 200
        /// bytes or fewer is copied unchanged.
        /// </summary>
        private static string TamperFile(string filePath)
        {
            // Creates a different file with a piece of the original file changed.
            string newFilePath = filePath + ".tampered";

            byte[] buffer = new byte[4096];
            int read = 1;
            long total = 0;

            using (FileStream r = new FileStream(filePath, FileMode.Open))
            {
                long fileLength = r.Length;
                using (FileStream w = new FileStream(newFilePath, FileMode.Create))
                {
                    // Read the file a few buffers at a time.
                    // Tamper with it. Write data on the new file.
                    while (total < fileLength)
                    {
                        read = r.Read(buffer, 0, 4096);
                        buffer[200] = 0x00;
                        w.Write(buffer, 0, read);
                        // The loop ends once the bytes written reach the length measured before
                        // copying.
                        total += read;
                    }
                }
            }
            return newFilePath;
        }

        #endregion

        #region Encrypting File method

        /// <summary>
        /// Reads CERTIFICATE_FILE through ReadPFXCertificate, parses the Base64 text as an
        /// LLCertificate, and encrypts filename into encrypted_filename with its public key. It
        /// returns the SHA-1 hash of the unencrypted input, which DecryptHtilFile or DecryptFile
        /// reproduce from the decrypted output when the round trip succeeds.
        /// </summary>
        public static string EncryptFile(string filename, string encrypted_filename, string CERTIFICATE_FILE)
        {
            string PemCertificateString = ReadPFXCertificate(CERTIFICATE_FILE);

            // 2. Loads the public key from a string
            AsymmetricCrypter ac = new AsymmetricCrypter(SupportedStreamAlgorithms.RijndaelManaged256_CBC);
            LLCertificate key;
            RSA pk;

            try
            {
                key = LLCertificate.CreateFromPemString(PemCertificateString); // Converts from PFX-format
                pk = key.PublicKey;

                // 3. Encrypts the file
                ac.Encrypt(new FileInfo(filename), new FileInfo(encrypted_filename), pk);
            }
            catch (Exception ex)
            {
                throw;
            }

            Hash new_hash = new Hash();
            new_hash.SetAlgorithm(AvailableHash.SHA1);
            return new_hash.ComputeHashFile(filename);
        }

        /// <summary>
        /// Takes its certificate from the current user's store through ReadPublicKey. Before
        /// encrypting, it writes the output of RandomString.Get(200) to filename, so the file's
        /// earlier contents are replaced and the returned hash is of that random content.
        /// </summary>
        public static string EncryptFile_x(string filename, string encrypted_filename)
        {
            string PemCertificateString = ReadPublicKey();

            // 1. Loads the public key from a string
            AsymmetricCrypter ac = new AsymmetricCrypter(SupportedStreamAlgorithms.RijndaelManaged256_CBC);
            LLCertificate key = LLCertificate.CreateFromPemString(PemCertificateString);
            RSA pk = key.PublicKey;

            // 2. Creates our random string
            FileManager fm = FileManager.Reference;
            String RandomData = RandomString.Get(200); // Fylle filen med en teststring
            fm.SaveFile(filename, RandomData);

            // 3. Encrypts the file
            ac.Encrypt(new FileInfo(filename), new FileInfo(encrypted_filename), pk);
            Hash new_hash = new Hash();
            new_hash.SetAlgorithm(AvailableHash.SHA1);
            return new_hash.ComputeHashFile(filename);
        }
        #endregion

        #region Decrypting File method
        // Then we retrieve the private key from our certificate to decrypt the file...
        public static string DecryptFile(string encryptedFile
                                         , string decryptedFile)
        {

            // Uses the private key that ReadPrivateKey selects from the store by issuer and
            // configured serial number. KeyFromXml loads that XML into an
            // RSACryptoServiceProvider, and the SHA-1 hash of the decrypted file is returned for
            // comparison with EncryptFile's hash.
            string PrivateKey = ReadPrivateKey();

            AsymmetricCrypter asymCrypter = new AsymmetricCrypter(SupportedStreamAlgorithms.
                                                                      RijndaelManaged256_CBC);
            RSACryptoServiceProvider cert = new RSACryptoServiceProvider();

            RSA privateKey = AsymmetricCrypter.KeyFromXml(cert, PrivateKey);

            try
            {
                // Decrypts the file with the private key.
                asymCrypter.Decrypt(new FileInfo(encryptedFile),
                                    new FileInfo(decryptedFile), privateKey);
            }
            catch (Exception ex)
            {
                throw;
            }

            Hash hash = new Hash();
            hash.SetAlgorithm(AvailableHash.SHA1);
            return hash.ComputeHashFile(decryptedFile);
        }
        #endregion Decrypting File method

        #region Public static string SignFile()

        /// <summary>
        /// Writes test.file from RandomString.Get(1000) and signs it with the XML_KEY_PAIR private
        /// key using SHA-1. The result goes to test.file.signed, and that name is returned for
        /// VerifySignedFile. Both names are relative to the working directory.
        /// </summary>
        public static string SignFile()
        {
            // Retrieves signing private key
            RSACryptoServiceProvider cert = new RSACryptoServiceProvider();
            RSA privateKey = AsymmetricCrypter.KeyFromXml(cert, XML_KEY_PAIR);
            // Creates test file
            FileManager fm = FileManager.Reference;
            fm.SaveFile("test.file", RandomString.Get(1000));
            Console.WriteLine("Created file: test.file (" + FileManager.FileSize("test.file") + " bytes)");
            // Signs test file
            AsymmetricCrypter.Sign(new FileInfo("test.file"), new FileInfo("test.file.signed"),
                                       privateKey, AvailableHash.SHA1);
            Console.WriteLine("Signed file: test.file.signed (" +
                                  FileManager.FileSize("test.file.signed") + " bytes)");

            return "test.file.signed";
        }

        #endregion Public static string SignFile()

        #region Public static bool VerifySignedFile(string signedFilePath)

        /// <summary>
        /// Checks the signed file against the public key of the embedded DIGITAL_CERTIFICATE_PEM.
        /// It uses SHA-1, the same hash SignFile passes to Sign, so the two must be changed
        /// together.
        /// </summary>
        public static bool VerifySignedFile(string signedFilePath)
        {
            LLCertificate key = LLCertificate.CreateFromPemString(DIGITAL_CERTIFICATE_PEM);
            RSA pk = key.PublicKey;

            return AsymmetricCrypter.VerifySignature(new FileInfo(signedFilePath), pk, AvailableHash.SHA1, false);
        }

        #endregion Public static bool VerifySignedFile(string signedFilePath)

        #region Public static void DeleteAllTestFiles()

        /// <summary>
        /// Deletes the fixed-name files that EncryptHtilPublicKey and DigitalSignExample clean up;
        /// names that do not exist are skipped by DeleteIfExist.
        /// </summary>
        public static void DeleteAllTestFiles()
        {
            DeleteIfExist("test.file.encrypted");
            DeleteIfExist("test.file.decrypted");
            DeleteIfExist("test.file.signed");
        }

        #endregion Public static void DeleteAllTestFiles()

        #region private static void DeleteIfExist(string fileName)

        private static void DeleteIfExist(string fileName)
        {
            if (File.Exists(fileName))
                File.Delete(fileName);
        }

        #endregion private static void DeleteIfExist(string fileName)

    }
}

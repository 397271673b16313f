// Stand-in for LLCryptoLib, which no registry serves. It holds only the members that
// RaltaZaFunctions (PublicKeyEncryption) calls and does their work with System.Security.Cryptography:
// hybrid file encryption (a random Rijndael key wrapped with RSA PKCS#1), RSA file signatures,
// file hashes, random strings and certificates read from files or base64 (PEM) text.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using LLCryptoLib.Hash;

namespace LLCryptoLib.Crypto
{
    public enum SupportedStreamAlgorithms
    {
        RijndaelManaged256_CBC
    }

    /// <summary>
    /// Encrypts a file for an RSA key holder. Encrypted file: [key length][RSA-wrapped key][IV][cipher text].
    /// Signed file: [signature length][signature][original bytes].
    /// </summary>
    public class AsymmetricCrypter
    {
        private readonly SupportedStreamAlgorithms algorithm;

        public AsymmetricCrypter(SupportedStreamAlgorithms algorithm)
        {
            this.algorithm = algorithm;
        }

        private static SymmetricAlgorithm CreateCipher()
        {
            RijndaelManaged cipher = new RijndaelManaged();
            cipher.KeySize = 256;
            cipher.Mode = CipherMode.CBC;
            cipher.Padding = PaddingMode.PKCS7;
            return cipher;
        }

        public void Encrypt(FileInfo source, FileInfo target, RSA publicKey)
        {
            using (SymmetricAlgorithm cipher = CreateCipher())
            {
                cipher.GenerateKey();
                cipher.GenerateIV();
                byte[] wrappedKey = new RSAPKCS1KeyExchangeFormatter(publicKey).CreateKeyExchange(cipher.Key);
                using (FileStream output = new FileStream(target.FullName, FileMode.Create))
                {
                    BinaryWriter writer = new BinaryWriter(output);
                    writer.Write(wrappedKey.Length);
                    writer.Write(wrappedKey);
                    writer.Write(cipher.IV);
                    writer.Flush();
                    using (CryptoStream crypto = new CryptoStream(output, cipher.CreateEncryptor(), CryptoStreamMode.Write))
                    using (FileStream input = source.OpenRead())
                        input.CopyTo(crypto);
                }
            }
        }

        public void Decrypt(FileInfo source, FileInfo target, RSA privateKey)
        {
            using (SymmetricAlgorithm cipher = CreateCipher())
            using (FileStream input = source.OpenRead())
            {
                BinaryReader reader = new BinaryReader(input);
                byte[] wrappedKey = reader.ReadBytes(reader.ReadInt32());
                cipher.Key = new RSAPKCS1KeyExchangeDeformatter(privateKey).DecryptKeyExchange(wrappedKey);
                cipher.IV = reader.ReadBytes(cipher.BlockSize / 8);
                using (CryptoStream crypto = new CryptoStream(input, cipher.CreateDecryptor(), CryptoStreamMode.Read))
                using (FileStream output = new FileStream(target.FullName, FileMode.Create))
                    crypto.CopyTo(output);
            }
        }

        /// <summary>Loads an RSA key (public, or public and private) from its XML form into rsa.</summary>
        public static RSA KeyFromXml(RSACryptoServiceProvider rsa, string xml)
        {
            rsa.FromXmlString(xml);
            return rsa;
        }

        public static void Sign(FileInfo source, FileInfo target, RSA privateKey, AvailableHash hash)
        {
            byte[] content = File.ReadAllBytes(source.FullName);
            RSAPKCS1SignatureFormatter formatter = new RSAPKCS1SignatureFormatter(privateKey);
            formatter.SetHashAlgorithm(Hash.Hash.Name(hash));
            byte[] signature = formatter.CreateSignature(Hash.Hash.Compute(hash, content));
            using (FileStream output = new FileStream(target.FullName, FileMode.Create))
            {
                BinaryWriter writer = new BinaryWriter(output);
                writer.Write(signature.Length);
                writer.Write(signature);
                writer.Write(content);
                writer.Flush();
            }
        }

        /// <summary>True when the signed file's content matches its signature under publicKey.
        /// The library passes false for the last argument (keep the signed file as it is).</summary>
        public static bool VerifySignature(FileInfo signedFile, RSA publicKey, AvailableHash hash, bool extractContent)
        {
            if (extractContent)
                throw new NotSupportedException("Extracting the content is not stood in for.");
            byte[] signature, content;
            using (FileStream input = signedFile.OpenRead())
            {
                BinaryReader reader = new BinaryReader(input);
                int length = reader.ReadInt32();
                if (length <= 0 || length > input.Length - 4)
                    return false;
                signature = reader.ReadBytes(length);
                content = reader.ReadBytes((int)(input.Length - 4 - length));
            }
            RSAPKCS1SignatureDeformatter deformatter = new RSAPKCS1SignatureDeformatter(publicKey);
            deformatter.SetHashAlgorithm(Hash.Hash.Name(hash));
            return deformatter.VerifySignature(Hash.Hash.Compute(hash, content), signature);
        }
    }
}

namespace LLCryptoLib.Hash
{
    public enum AvailableHash
    {
        SHA1
    }

    public class Hash
    {
        private AvailableHash algorithm = AvailableHash.SHA1;

        public void SetAlgorithm(AvailableHash algorithm)
        {
            this.algorithm = algorithm;
        }

        /// <summary>The file's hash as hexadecimal text.</summary>
        public string ComputeHashFile(string path)
        {
            byte[] digest;
            using (HashAlgorithm h = HashAlgorithm.Create(Name(algorithm)))
            using (FileStream input = File.OpenRead(path))
                digest = h.ComputeHash(input);
            return BitConverter.ToString(digest).Replace("-", "");
        }

        internal static string Name(AvailableHash algorithm)
        {
            return algorithm.ToString();
        }

        internal static byte[] Compute(AvailableHash algorithm, byte[] data)
        {
            using (HashAlgorithm h = HashAlgorithm.Create(Name(algorithm)))
                return h.ComputeHash(data);
        }
    }
}

namespace LLCryptoLib.Utils
{
    public class FileManager
    {
        private static readonly FileManager reference = new FileManager();

        public static FileManager Reference
        {
            get { return reference; }
        }

        public void SaveFile(string path, string content)
        {
            File.WriteAllText(path, content);
        }

        public static long FileSize(string path)
        {
            return new FileInfo(path).Length;
        }
    }
}

namespace LLCryptoLib.Rand
{
    public static class RandomString
    {
        private const string Characters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";

        /// <summary>A string of the given length drawn from letters and digits by a cryptographic generator.</summary>
        public static string Get(int length)
        {
            byte[] random = new byte[length];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
                rng.GetBytes(random);
            StringBuilder text = new StringBuilder(length);
            foreach (byte b in random)
                text.Append(Characters[b % Characters.Length]);
            return text.ToString();
        }
    }
}

namespace LLCryptoLib.Security.Certificates
{
    /// <summary>A certificate read from a file (DER, PEM or PFX without password).</summary>
    public class Certificate
    {
        protected readonly X509Certificate2 x509;

        protected Certificate(X509Certificate2 x509)
        {
            this.x509 = x509;
        }

        public static Certificate CreateFromCerFile(string path)
        {
            return new Certificate(new X509Certificate2(path, "", X509KeyStorageFlags.Exportable));
        }

        public RSA PublicKey
        {
            get { return (RSA)x509.PublicKey.Key; }
        }

        /// <summary>The private key, or null when the file holds none.</summary>
        public RSA PrivateKey
        {
            get { return x509.HasPrivateKey ? (RSA)x509.PrivateKey : null; }
        }
    }

    /// <summary>A certificate given as base64 text, with or without PEM header lines.</summary>
    public class LLCertificate : Certificate
    {
        private LLCertificate(X509Certificate2 x509) : base(x509)
        {
        }

        public static LLCertificate CreateFromPemString(string pem)
        {
            StringBuilder base64 = new StringBuilder();
            foreach (string line in pem.Split('\n'))
                if (!line.StartsWith("-----"))
                    base64.Append(line.Trim());
            return new LLCertificate(new X509Certificate2(Convert.FromBase64String(base64.ToString())));
        }
    }
}

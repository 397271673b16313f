/*
 * Encrypts a file with PublicKeyEncryption for a certificate made by Tools.MakePfx, decrypts it
 * with the same pfx and checks that the text comes back whole. A second test checks that
 * encrypting for a certificate file that does not exist throws and writes no output.
 */
using System;
using System.IO;
using RaltaZa.Functions.Utilities;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    public class CryptoTests
    {
        [Fact]
        public void FileEncryptedForACertificateDecryptsWithItsPrivateKey()
        {
            string dir = Tools.TempDir();
            string pfx = Tools.MakePfx(dir, "/CN=Test Lege");
            string plain = Path.Combine(dir, "rapport.xml"), encrypted = plain + ".enc", decrypted = plain + ".dec";
            File.WriteAllText(plain, "<Rapport>diabetes 2020</Rapport>");

            string plainHash = PublicKeyEncryption.EncryptFile(plain, encrypted, pfx);
            // The encrypted file must not hold the marker word of the plain text.
            Assert.DoesNotContain("diabetes", File.ReadAllText(encrypted));

            string decryptedHash = PublicKeyEncryption.DecryptHtilFile(encrypted, decrypted, pfx);
            Assert.Equal("<Rapport>diabetes 2020</Rapport>", File.ReadAllText(decrypted));
            // Both calls return a 40-character hash, and their being equal ties the decrypted
            // bytes to the plain ones.
            Assert.Equal(40, plainHash.Length);
            Assert.Equal(plainHash, decryptedHash);
        }

        [Fact]
        public void EncryptionFailsForAMissingCertificateFile()
        {
            string dir = Tools.TempDir();
            string plain = Path.Combine(dir, "a.txt");
            File.WriteAllText(plain, "x");
            Assert.ThrowsAny<Exception>(() => PublicKeyEncryption.EncryptHtilPublicKey(plain, plain + ".enc", Path.Combine(dir, "mangler.pfx")));
            // The failed call must leave no .enc file behind.
            Assert.False(File.Exists(plain + ".enc"));
        }
    }
}

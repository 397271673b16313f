using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using RaltaZa.Functions.Utilities;
using Xunit;

namespace RaltaZaFunctions.Tests
{
    /// <summary>
    /// The smart card is stood in for by a certificate with its key in Mono's CurrentUser\My store (the tests'
    /// own store: XDG_CONFIG_HOME in the runsettings), issued by a test CA that the store trusts.
    /// </summary>
    public sealed class CardStore
    {
        public readonly string Dir;

        public CardStore()
        {
            string config = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME");
            Assert.False(string.IsNullOrEmpty(config), "runsettings set no store of the tests' own");
            if (Directory.Exists(config))
                Directory.Delete(config, true);
            string dir = Tools.TempDir();
            Func<string, string> openssl = args => Tools.Run("openssl", args.Replace("$D", dir));
            openssl("req -x509 -newkey rsa:2048 -nodes -days 30 -keyout $D/ca.key -out $D/ca.crt -subj \"/C=NO/O=Test/CN=Buypass Class 3 Test CA\"");
            openssl("req -newkey rsa:2048 -nodes -keyout $D/card.key -out $D/card.csr -subj \"/C=NO/CN=PER HANSEN/serialNumber=9578-4050-000001234\"");
            File.WriteAllText(Path.Combine(dir, "ext.cnf"), "keyUsage=critical,nonRepudiation\n");
            openssl("x509 -req -in $D/card.csr -CA $D/ca.crt -CAkey $D/ca.key -CAcreateserial -days 30 -out $D/card.cer -outform DER -extfile $D/ext.cnf");
            openssl("x509 -in $D/card.cer -inform DER -out $D/card.pem");
            openssl("pkcs12 -export -legacy -macalg sha1 -out $D/card.p12 -inkey $D/card.key -in $D/card.pem -passout pass:kort");
            Tools.Run("cert-sync", "--quiet --user " + dir + "/ca.crt");
            Tools.Run("certmgr", "-add -c My " + dir + "/card.cer");
            Tools.Run("certmgr", "-importKey -c -p kort My " + dir + "/card.p12");
            Dir = dir;
        }
    }

    public class SmartCardTests : IClassFixture<CardStore>
    {
        private readonly string dir;

        public SmartCardTests(CardStore store)
        {
            dir = store.Dir;
        }

        [Fact]
        public void SignatureGivesTheCardHoldersNameAfterSigningXml()
        {
            string cwd = Directory.GetCurrentDirectory();
            Directory.SetCurrentDirectory(dir);
            try
            {
                string[] parts = SmartcardSign.GetSmartcardSignature().Split(',');
                Assert.True(parts.Length >= 3, string.Join(",", parts));
                Assert.Contains(parts, p => p.Trim() == "CN=PER HANSEN");
                Assert.Contains("<Signature", File.ReadAllText(Path.Combine(dir, "signedExample.xml")));
            }
            finally
            {
                Directory.SetCurrentDirectory(cwd);
            }
        }
    

        [Fact]
        public void LoginGivesTheCardCredentialAsUserNameAndThePinAsPassword()
        {
            // The PIN as b_Click leaves it. A box (Login's catch) would block its thread, so the test waits a while only.
            SmartCard.pin = "4711";
            X509Certificate2 cert = SmartCard.GetClientCertificate();
            SmartCard.UserLoginInfo login = new SmartCard.UserLoginInfo();
            Thread logon = new Thread(() => login = new SmartCard().Login(cert)) { IsBackground = true };
            logon.Start();
            Assert.True(logon.Join(TimeSpan.FromSeconds(30)), "Login showed a box");
            Assert.Contains(cert.GetCertHashString(), login.username);
            IntPtr password = Marshal.SecureStringToGlobalAllocUnicode(login.password);
            try
            {
                Assert.Equal("4711", Marshal.PtrToStringUni(password));
            }
            finally
            {
                Marshal.ZeroFreeGlobalAllocUnicode(password);
            }
        }
    }
}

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
    /// The smart card is stood in for by the suite's test certificate (stubs/SmartCard/testcert.sh) with its key in
    /// Mono's CurrentUser\My store (the tests' own store: XDG_CONFIG_HOME in the runsettings), issued by a test CA
    /// that the store trusts.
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
            Dir = Tools.TempDir();
            Tools.Run("bash", "\"" + Servers.StubFile("SmartCard/testcert.sh") + "\" install " + Dir);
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
                Assert.Contains(parts, p => p.Trim() == "CN=Lege Test");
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
            // The PIN as LoginButton_Click leaves it. A box (Login's catch) would block its thread, so the test waits a while only.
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

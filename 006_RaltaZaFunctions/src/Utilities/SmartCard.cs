/*
 * Logs a user in with a smart card certificate by restarting the running program under a
 * credential built from that certificate. SmartCardLogon first picks a certificate from the
 * current user's personal store through GetClientCertificate, then shows a small modal PIN form.
 * Its Login button stores the PIN, hides the form and calls Login, which marshals the certificate
 * hash into a credential string used as the user name, with the PIN as password. The static pin
 * and cert fields carry this state between the methods, so SmartCardLogon must run before the
 * button handler. GetPKIcertificate is a separate lookup by issuer and key usage.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Diagnostics;
using System.Security.Cryptography.X509Certificates;


namespace RaltaZa.Functions.Utilities
{
    public class SmartCard 
    {
        #region P/Invokes

            /// <summary>
            /// Turns a credential structure into a string that Windows accepts in place of a user
            /// name; credType 1 (CertCredential below) says the structure holds a certificate hash.
            /// </summary>
            [DllImport("advapi32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
            public static extern bool CredMarshalCredential(int credType,IntPtr credential,out IntPtr marshaledCredential);

            [DllImport("user32.dll", CharSet = CharSet.Auto, CallingConvention = CallingConvention.StdCall)]
            static extern IntPtr GetDC(IntPtr hWnd);

        #endregion

            #region SmartCardLogon

        /// <summary>
        /// Shows a modal PIN dialog; the certificate is read before the dialog so LoginButton_Click can use
        /// it. If no certificate is chosen, cert stays null and Login does nothing.
        /// </summary>
        public void SmartCardLogon()
        {
            cert = GetClientCertificate();

            // The form is built in code; its Name, and the names of its controls, are what the
            // click handlers use to find it again through Application.OpenForms.
            Form pinForm = new Form();
            pinForm.Height = 75;
            pinForm.Width = 165;
            pinForm.MaximizeBox = false;
            pinForm.MinimizeBox = false;
            pinForm.ControlBox = false;
            pinForm.Name = "frmCaCLogin";
            pinForm.Text = "Enter Pin";
            pinForm.FormBorderStyle = FormBorderStyle.FixedSingle;

            TextBox pinBox = new TextBox();
            pinBox.Name = "txtCaCLogin";
            pinBox.PasswordChar = '*';
            pinBox.Width = 152;
         
            pinForm.Controls.Add(pinBox);

            Button loginButton = new Button();
            loginButton.FlatStyle = FlatStyle.Flat;
            loginButton.Text = "Login";
            loginButton.Name = "butCacLogin";
            loginButton.Click += new EventHandler(LoginButton_Click);

            Button cancelButton = new Button();
            cancelButton.Text = "Cancel";
            cancelButton.FlatStyle = FlatStyle.Flat;
            cancelButton.Name = "butCancel";
            cancelButton.Click += new EventHandler(CancelButton_Click);

            pinForm.Controls.Add(loginButton);
            pinForm.Controls.Add(cancelButton);
            // All controls start at the top-left: the buttons drop 20 pixels below the PIN box,
            // and Cancel moves right by the Login button's width plus 2 so the two sit side by
            // side.
            pinForm.Controls["butCacLogin"].Top += 20;
            pinForm.Controls["butCancel"].Left += pinForm.Controls["butCacLogin"].Width + 2;
            pinForm.Controls["butCancel"].Top += 20;
            pinForm.TopMost = true;
            // Blocks until the form is closed; hiding it in LoginButton_Click also ends this call.
            pinForm.ShowDialog();            
       }

        /// <summary>
        /// Closes the PIN form and the form named frmLogin and shows frmHome; the OpenForms indexer
        /// returns null for a form that is not open, so all three must be open or this throws.
        /// </summary>
        private void CancelButton_Click(object sender, EventArgs e)
        {
            Application.OpenForms["frmHome"].Show();
            Application.OpenForms["frmLogin"].Close();
            Application.OpenForms["frmCaCLogin"].Close();
        }

        /// <summary>
        /// Relies on cert having been set by SmartCardLogon; the PIN is read from the text box
        /// found by its control name.
        /// </summary>
        private void LoginButton_Click(object sender, EventArgs e)
        {
            pin = Application.OpenForms["frmCaCLogin"].Controls["txtCaCLogin"].Text;
            Application.OpenForms["frmCaCLogin"].Hide();
            if (cert != null)
            {
                UserLoginInfo login = Login(cert);
                // An empty user name means CredMarshalCredential failed in Login, so nothing is
                // started and the PIN form stays hidden.
                if(login.username != string.Empty)
                {
                    try
                    {
                        // Starts a second copy of this program under the marshaled certificate
                        // credential with the PIN as password; UseShellExecute must be false for
                        // UserName and Password to be used. The current copy exits only if the
                        // start succeeds.
                        ProcessStartInfo psi = new ProcessStartInfo();
                        psi.FileName = Application.ExecutablePath;
                        psi.UserName = login.username;
                        psi.Password = login.password;
                        psi.UseShellExecute = false;
                        Process.Start(psi);
                        Application.Exit();
                    }
                    catch (Exception ex)
                    {
                        // Matches the failed-logon message by its English text, so a wrong PIN or
                        // missing card gets the hint and any other error shows its own message.
                        if (ex.Message.Contains("Logon failure: unknown user name or bad password"))
                        {
                            MessageBox.Show("Ensure you SmartCard has been inserted and you have entered the correct pin!", ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }
                        else
                        {
                            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        }

                        //Incorrect pin, restart process.
                        Application.OpenForms["frmCaCLogin"].Show();

                    }
                }
            }
        }
        
        /// <summary>
        /// Builds the logon credential from cert and the static pin. The certificate hash goes into
        /// CERT_CREDENTIAL_INFO, which is copied to unmanaged memory and passed to
        /// CredMarshalCredential; the returned string becomes username. If marshaling fails,
        /// username stays empty. Any exception shows a message box and returns the struct with its
        /// fields unset.
        /// </summary>
        public UserLoginInfo Login(X509Certificate2 cert)
        {
            UserLoginInfo ul = new UserLoginInfo();
            try
            {

                CERT_CREDENTIAL_INFO info = new CERT_CREDENTIAL_INFO();
                // cbSize is the marshaled size: a 4-byte uint plus the 20-byte inline hash array,
                // 24 bytes in all.
                info.cbSize = (uint)Marshal.SizeOf(typeof(CERT_CREDENTIAL_INFO));
                // GetCertHash returns the 20-byte SHA-1 hash, which matches the fixed array size
                // the structure marshals.
                info.rgbHashOfCert = cert.GetCertHash();

                int structSize = Marshal.SizeOf(info);
                IntPtr pInfo = Marshal.AllocHGlobal(structSize);
                Marshal.StructureToPtr(info, pInfo, false);

                IntPtr cred = IntPtr.Zero;


                bool res = CredMarshalCredential(CertCredential, pInfo, out cred);
                string username = string.Empty;
                string domain = string.Empty;
                string CaCpin = string.Empty;


                if (res)
                {
                    username = "";
                    // The local named domain holds the marshaled credential string, read up to its
                    // terminating null, and is returned as the user name below.
                    domain = Marshal.PtrToStringUni(cred);
                    CaCpin = pin;

                }

                SecureString secureString = new SecureString();
                // The PIN is copied character by character into a SecureString because
                // ProcessStartInfo.Password takes that type.
                foreach (char c in pin)
                {
                    secureString.AppendChar(c);
                }


                ul.domain = System.Environment.UserDomainName; ;
                ul.username = domain;
                ul.password = secureString;
                return ul;

            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
                return ul;
            }
        }

        /// <summary>
        /// Opens up a form with a collection of X509 certificates
        /// </summary>
        /// <returns>X509Certificate2 from users Computer->Certificate store</returns>
        public static X509Certificate2 GetClientCertificate()
        {

            IntPtr ptrHwnd = IntPtr.Zero;
            X509Certificate2 pUserCertificate = null;
            X509Certificate xCertificate = null;

       
            X509Store userCaStore = new X509Store(StoreName.My, StoreLocation.CurrentUser);

            try
            {
                // OpenExistingOnly makes Open throw if the store does not exist instead of
                // creating it; the finally still closes the store and the exception reaches the
                // caller.
                userCaStore.Open(OpenFlags.OpenExistingOnly);

                if (userCaStore.Certificates != null && userCaStore.Certificates.Count > 0)
                {
                    // A single certificate is returned without showing the list and without
                    // checking what it is for.
                    if (userCaStore.Certificates.Count == 1)
                    {
                        pUserCertificate = userCaStore.Certificates[0];
                    }
                    else
                    {
                        X509Certificate2Collection cRequired;
                        // SingleSelection lets the user pick at most one; if the user cancels,
                        // nothing is selected and the method returns null.
                        cRequired = X509Certificate2UI.SelectFromCollection(userCaStore.Certificates, "Digital Certificates", "Select a certificate from the following list:", X509SelectionFlag.SingleSelection, ptrHwnd);
                        if (cRequired != null && cRequired.Count > 0)
                            pUserCertificate = cRequired[0];
                    }
                }

            }
            finally 
            {
                userCaStore.Close();
            }
            return pUserCertificate;
        }


        /// <summary>
        /// Checks and returns certificate with keys to spesific CNs.
        /// Not for use as this .Net code for using software in windows is very instable!
        /// </summary>
        /// <returns>X509 certificate based on Keyusage</returns>
        public static X509Certificate2 GetPKIcertificate()
        {

            IntPtr ptrHwnd = IntPtr.Zero;
            X509Certificate2 pUserCertificate = null;
            X509Certificate xCertificate = null;


            X509Store userCaStore = new X509Store(StoreName.My, StoreLocation.CurrentUser);

            try
            {
                userCaStore.Open(OpenFlags.OpenExistingOnly);

                if (userCaStore.Certificates != null && userCaStore.Certificates.Count > 0)
                {
                    if (userCaStore.Certificates.Count == 1)
                    {
                        pUserCertificate = userCaStore.Certificates[0];
                    }
                    else
                    {
                        // With more than one certificate, returns the first one whose issuer name
                        // contains a fixed CA name and whose Key Usage extension includes digital
                        // signature; if none matches, the result stays null.
                        X509Certificate2Enumerator enumerator = userCaStore.Certificates.GetEnumerator();

                        while (enumerator.MoveNext())
                        {
                            X509Certificate2 certificate = enumerator.Current;

                            String certificateName = certificate.GetIssuerName(); // Issuer X509 CN
                            if (certificateName.ToLower().Contains("buypass class 3 ca 1"))
                            {

                                string certInfo = certificate.GetFormat();

                                try
                                {
                                    string CAName = "";
                                    foreach (X509Extension extension in certificate.Extensions)
                                    {
                                        // OID friendly names follow the system language, so both
                                        // the English name and a localized one are accepted.
                                        if (extension.Oid.FriendlyName == "Key Usage" | extension.Oid.FriendlyName == "bruk av nøkler")
                                        {
                                            X509KeyUsageExtension ext = (X509KeyUsageExtension)extension;
                                            Console.WriteLine(ext.KeyUsages);
                                            // KeyUsages.ToString lists flag names, for example
                                            // "DigitalSignature, NonRepudiation", which lowercased
                                            // contains "digitalsignature".
                                            if (ext.KeyUsages.ToString().ToLower().Contains("digitalsignature") | ext.KeyUsages.ToString().ToLower().Contains("digital signatur"))
                                            {
                                                userCaStore.Close();
                                                return certificate;
                                            }
                                        }
                                    }
                                }
                                catch (CryptographicException)
                                {
                                    // A CryptographicException while reading one certificate's
                                    // extensions is logged, and the search moves on to the next
                                    // certificate.
                                    Console.WriteLine("Information could not be written out for this certificate.");
                                }
                            }
                        }


                    }
                }

            }
            finally
            {
                userCaStore.Close();
            }

            return pUserCertificate;
        }



        #endregion
            #region private

        /// <summary>
        /// Certificate credential type value passed as credType to CredMarshalCredential.
        /// </summary>
        internal static int CertCredential = 1;

        /// <summary>
        /// Managed layout of the Windows certificate credential structure: a size field followed by
        /// the certificate hash.
        /// </summary>
        internal struct CERT_CREDENTIAL_INFO
        {
            public uint cbSize;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 20)]
            public byte[] rgbHashOfCert;
        }

        /// <summary>
        /// Static, so shared by every SmartCard instance: SmartCardLogon sets cert,
        /// LoginButton_Click sets pin, and Login reads pin.
        /// </summary>
        public static string pin = null;
        public static X509Certificate2 cert = null;


        /// <summary>
        /// Result of Login; username carries the marshaled credential string and password the PIN.
        /// </summary>
        public struct UserLoginInfo
        {
            public string domain;
            public string username;
            public SecureString password;
        }
        #endregion
    }
  
}

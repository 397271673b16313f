using System;
using System.Text;
using System.Data.SqlClient;
using RaltaZa.Enumerations;
using System.Windows.Forms;
using System.Security.Cryptography.X509Certificates;
using System.Security;
using System.Net.Cache;
using System.Security.Cryptography;
using System.Xml;
using System.Security.Cryptography.Xml;

namespace RaltaZa.Functions.Utilities
{
    public class SmartcardSign
    {
        static SecureString KeyPassword = null;
        public static string GetSmartcardSignature()
        {
            try
            {
                X509Certificate2 cert = getCertificate();
                string displayName = "";

                RSACryptoServiceProvider key = GetKey(cert);
                if (key != null)
                {
                    displayName = cert.GetName();
                }
                else
                {
                    return "";
                }

                CreateSomeXml("Example.xml");
                Console.WriteLine("New XML file created.");

                // Sign the XML file.
                SignXmlFile("Example.xml", "signedExample.xml", key, cert);
                Console.WriteLine("XML file signed.");

                // Verify the signature of the signed XML.
                Console.WriteLine("Verifying signature...");
                bool result = VerifyXmlFile("signedExample.xml", key);

                // Display the results of the signature verification to
                // the console.
                if (result)
                {
                    Console.WriteLine("The XML signature is valid.");
                }
                else
                {
                    Console.WriteLine("The XML signature is not valid.");
                }


                return displayName;
            }
            catch (CryptographicException e)
            {
                Console.WriteLine(e.Message);
                return e.Message;
            }
        }

        //High level code

        public static X509Certificate2 getCertificate()
        {
            X509Store st = new X509Store(StoreName.My, StoreLocation.CurrentUser);
            st.Open(OpenFlags.OpenExistingOnly);
            X509Certificate2Collection coll = st.Certificates;
            coll = coll.Find(X509FindType.FindByTimeValid, DateTime.Now, true);
            coll = coll.Find(X509FindType.FindByIssuerName, "Buypass Class 3", true);
            coll = coll.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.NonRepudiation, true);
            st.Close();

            if (coll.Count > 1)
            {
                coll = X509Certificate2UI.SelectFromCollection(coll, "Select certificate", "Please select signing certificate",
                    X509SelectionFlag.SingleSelection);
            }

            if (coll.Count == 0)
            {
                return null;
            }

            return coll[0];
        }

        // Low level code to access sc keys
        public static RSACryptoServiceProvider GetKey(X509Certificate2 cert)
        {
            try
            {
                if (!cert.HasPrivateKey)
                {
                    return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
            return (RSACryptoServiceProvider)cert.PrivateKey;
        }

        public static void SignXmlFile(string FileName, string SignedFileName, RSA Key, X509Certificate2 cert)
        {
            // Create a new XML document.
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;

            // Load the passed XML file using its name.
            using (XmlTextReader reader = new XmlTextReader(FileName))
            {
                reader.DtdProcessing = DtdProcessing.Prohibit;
                doc.Load(reader);
            }

            // Create a SignedXml object.
            SignedXml signedXml = new SignedXml(doc);

            // Add the key to the SignedXml document.
            signedXml.SigningKey = Key;

            // Create a reference to be signed.
            Reference reference = new Reference();
            reference.Uri = "";

            // Add an enveloped transformation to the reference.
            XmlDsigEnvelopedSignatureTransform env = new XmlDsigEnvelopedSignatureTransform();
            reference.AddTransform(env);

            // Add the reference to the SignedXml object.
            signedXml.AddReference(reference);

            // Create a new KeyInfo object.
            KeyInfo keyInfo = new KeyInfo();

            // Load the certificate into a KeyInfoX509Data object
            // and add it to the KeyInfo object.
            keyInfo.AddClause(new KeyInfoX509Data(cert));
            keyInfo.AddClause(new RSAKeyValue((RSA)cert.PublicKey.Key));

            // Add the KeyInfo object to the SignedXml object.
            signedXml.KeyInfo = keyInfo;

            signedXml.ComputeSignature();

            // Get the XML representation of the signature and save
            // it to an XmlElement object.
            XmlElement xmlDigitalSignature = signedXml.GetXml();

            // Append the element to the XML document.
            doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, true));

            if (doc.FirstChild is XmlDeclaration)
            {
                doc.RemoveChild(doc.FirstChild);
            }

            // Save the signed XML document to a file specified
            // using the passed string.
            XmlTextWriter xmltw = new XmlTextWriter(SignedFileName, new UTF8Encoding(false));
            doc.WriteTo(xmltw);
            xmltw.Close();
        }

        // Sample to verify a XML Signature
        public static bool VerifyXmlFile(String Name, RSA Key)
        {
            // Create a new XML document.
            XmlDocument xmlDocument = new XmlDocument();
            xmlDocument.XmlResolver = null;

            // Load the passed XML file into the document.
            xmlDocument.Load(Name);

            // Create a new SignedXml object and pass it
            // the XML document class.
            SignedXml signedXml = new SignedXml(xmlDocument);

            // Find the "Signature" node and create a new
            // XmlNodeList object.
            XmlNodeList nodeList = xmlDocument.GetElementsByTagName("Signature");

            // Load the signature node.
            signedXml.LoadXml((XmlElement)nodeList[0]);

            // Check the signature and return the result.
            return signedXml.CheckSignature(Key);
        }

        public static void CreateSomeXml(string FileName)
        {
            // Create a new XML document.
            XmlDocument doc = new XmlDocument();

            // Create the XML to sign.
            XmlNode child = doc.CreateNode(XmlNodeType.Element, "", "MyElement", "samples");
            child.InnerText = "Example text to be signed.";
            doc.AppendChild(child);

            // Save the document to a file.
            XmlTextWriter writer = new XmlTextWriter(FileName, new UTF8Encoding(false));
            doc.WriteTo(writer);
            writer.Close();
        }

    }
}

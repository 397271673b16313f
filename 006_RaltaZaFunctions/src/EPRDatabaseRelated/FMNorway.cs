/*
 * Reads prescription records from a SQL Server database, whose connection string comes from a
 * value in the local machine registry, and appends them as rows to a DataTable supplied by the
 * caller. GetQuery builds the prescription SELECT and uses ExecuteSQL to check INFORMATION_SCHEMA,
 * so the column names match the Documents table that is actually present. FMDatabaseExists and
 * TestQueryWorking run that query once to confirm the database answers. GetFMdata first loads a
 * lookup from package number to name and pack size. It then runs a query with GetQuery's column
 * aliases, unpacks compressed XML through DecompressData, and reads drug, pack and status fields
 * from each message. The class keeps no fields, and each method that queries a database opens its
 * own SqlConnection.
 */
using System;
using System.IO.Compression;
using RaltaZa.Functions.Utilities;
using System.Xml;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Text;
using System.IO;


namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Static helpers only: every call reads the connection string again, so a change to the
    /// registry value takes effect on the next call.
    /// </summary>
    public static class FMNorway
    {
        /// <summary>
        /// Returns true only when the registry value exists and the full prescription query for
        /// these filters runs without an exception. The filter strings are passed on unchanged to
        /// GetQuery.
        /// </summary>
        public static bool FMDatabaseExists(string PatientID, string CareProvider, DateTime FromDateFM, DateTime ToDateFM)
        {
            // Registry.GetValue returns null when the key or the value name is absent, and that
            // case is reported as false without touching the database.
            object result = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Theriak\eResept Forskrivningsmodul\Server", "DatabaseConnectionString", null);

            if (result != null)
            {
                // The probe runs the real query with the caller's filters and date range, so a
                // filter fragment that makes the SQL invalid also gives false.
                if (TestQueryWorking(PatientID, CareProvider, FromDateFM, ToDateFM))
                {
                    // Check that the query is working
                    return true;
                }
                else
                {
                    return false;
                }

            }
            else
            {
                return false;
            }

        }



        /// <summary>
        /// The same registry value read by FMDatabaseExists. Every connecting method in this class
        /// except Doooo gets its string from here.
        /// </summary>
        public static string GetFMConnectionString()
        {
            object result = Microsoft.Win32.Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Theriak\eResept Forskrivningsmodul\Server", "DatabaseConnectionString", null);
            if (result != null)
            {
                return result.ToString();
            }
            else
            {
                // With no registry value, callers build a SqlConnection from an empty string, so
                // the failure appears at Open rather than here.
                return "";
            }
        }



        /// <summary>
        /// Gets the earliest CreateTime of any prescription version whose prescription type is
        /// 'eRp', or null when it cannot be read.
        /// </summary>
        public static DateTime? GetFirstFMDate()
        {
            // The connection is opened before the try block below, so a failure to connect
            // propagates to the caller instead of producing null.
            SqlConnection conn = new SqlConnection(GetFMConnectionString());

            // MIN over an empty result set gives NULL. ExecuteScalar then returns DBNull, the cast
            // to DateTime throws, and the catch turns that into a null return.
            string sqlQueryStatement = @"SELECT MIN(CreateTime) FROM Prescriptions INNER JOIN
                              PrescriptionVersions ON PrescriptionVersions.PrescriptionId = Prescriptions.Id
                              WHERE PrescriptionType = 'eRp'";

            SqlCommand command = new SqlCommand(sqlQueryStatement, conn);

            conn.Open();
            // This is set after Open but before execution, which is all that matters: the
            // 300-second limit applies to ExecuteScalar.
            command.CommandTimeout = 300;

            DateTime thedate = new DateTime();
            try
            {
                thedate = (DateTime)command.ExecuteScalar();
                return thedate;
            }
            catch (Exception ee)
            {
                // Any failure while executing or casting, not only an empty result, ends here as
                // null.
                DateTime? dt = null;
                return dt;
            }



        }





        /// <summary>
        /// Executes the whole query built by GetQuery and discards the rows. Only the absence of an
        /// exception counts. GetQuery itself already runs up to three INFORMATION_SCHEMA checks on
        /// separate connections before this command exists.
        /// </summary>
        public static bool TestQueryWorking(string PatientID, string CareProvider, DateTime FromDateFM, DateTime ToDateFM)
        {
            SqlConnection conn = new SqlConnection(GetFMConnectionString());
            bool QueryWorks = true;
            SqlCommand command = new SqlCommand(GetQuery(PatientID, CareProvider, FromDateFM, ToDateFM), conn);
            // This is twice the timeout used in GetFirstFMDate, because the probe executes the
            // full, unrestricted join for the whole date range.
            command.CommandTimeout = 600;
            try
            {
                conn.Open();
                // ExecuteNonQuery still runs the SELECT to completion on the server, so a broken
                // join, a bad filter fragment or a missing column surfaces here.
                command.ExecuteNonQuery();
            }
            catch (Exception ee)
            {
                return false;
            }
            finally
            {
                // The finally block closes the connection on both the success path and the
                // return-false path.
                conn.Close();
            }
            return true;

        }


        /// <summary>
        /// Runs the same element lookups GetFMdata uses, but against one embedded sample message
        /// instead of database rows. It returns nothing.
        /// </summary>
        public static void TestShit()
        {
            string strPN = "";
            string strDN = "";
            DateTime dtD = new DateTime(1900, 1, 1);
            DateTime dtP = new DateTime(1900, 1, 1);
            string strMT = "";
            string strMedicationName = "";
            string strMedicationForm = "";
            string strMedicationFormUnit = "";
            string strMedicationStrength = "";
            string strMedicationSize = "";
            string strMedicationSizeUnit = "";
            int intMedicationSize = 1;
            string strRefCode = "";
            int iDosage = 1;
            string currentDose = "";
            string strSeponert = "";
            string strBilKode = "";
            long SStartNr = 0;
            long SSluttNr = 0;
            XmlDocument xmldoc = new XmlDocument();
            // LoadXml throws XmlException if the literal is not well-formed, and nothing catches
            // it here.
            xmldoc.LoadXml(@"<MsgHead xmlns=""http://www.kith.no/xmlstds/msghead/2006-05-24""><MsgInfo><Type DN=""Resept"" V=""ERM1"" /><MIGversion>v1.2 2006-05-24</MIGversion><GenDate>2013-11-13T16:32:24.8395222+01:00</GenDate><MsgId>CAD16295-EEF0-498F-88DF-E9FF4947A55C</MsgId><Patient><FamilyName>NORDMANN</FamilyName><GivenName>KARI</GivenName><DateOfBirth>2003-02-24</DateOfBirth><Sex V=""2"" DN=""Kvinne"" /><Ident><Id>24020300000</Id><TypeId DN=""Fødselsnummer"" V=""FNR"" S=""2.16.578.1.12.4.1.1.8116"" /></Ident><Address><Type DN=""Bostedsadresse"" V=""H"" /><StreetAdr>TESTGATA</StreetAdr><PostalCode>0352</PostalCode><City>OSLO</City></Address></Patient></MsgInfo><Document><RefDoc><MsgType V=""XML"" DN=""XML-instans"" /><Content><Resept xmlns=""http://www.kith.no/xmlstds/eresept/m1/2010-05-01""><Forskrivningsdato>2013-11-13+01:00</Forskrivningsdato><Utloper>2014-11-13+01:00</Utloper><RefNr></RefNr><m1:ReseptDokLegemiddel xmlns:fs=""http://www.kith.no/xmlstds/eresept/forskrivning/2010-04-01"" xmlns:m1=""http://www.kith.no/xmlstds/eresept/m1/2010-05-01""><m1:Varegruppekode DN=""Legemiddel"" V=""L"" /><m1:Antall>1</m1:Antall><m1:Reiterasjon>0</m1:Reiterasjon><m1:BytteresRekvirent DN=""Ja"" V=""1"" /><fs:Forskrivning><fs:DosVeiledEnkel>asdasd</fs:DosVeiledEnkel><fs:Bruk DN=""Fast"" V=""1"" /><fs:Legemiddelpakning><fs:Atc DN=""Diklofenak"" S=""2.16.578.1.12.4.1.1.7180"" V=""M01AB05"" /><fs:NavnFormStyrke>legemiddelblanding1 Enterotablett 25 mg</fs:NavnFormStyrke><fs:Reseptgruppe DN=""Reseptgruppe C"" V=""C"" /><fs:Varenr>411868</fs:Varenr></fs:Legemiddelpakning></fs:Forskrivning></m1:ReseptDokLegemiddel><OppdatertFest>2012-09-24T09:22:13</OppdatertFest></Resept></Content></RefDoc></Document></MsgHead>");

            string Forskrivning = "Forskrivning";
            string Legemiddelpakning = "Legemiddelpakning";
            string Bruk = "Bruk";
            string Antall = "Antall";
            string Varenr = "Varenr";
            string Reiterasjon = "Reiterasjon";
            string Atc = "Atc";
            string NavnFormStyrke = "NavnFormStyrke";
            // The lookup by the plain local name fails on documents whose elements carry an
            // explicit m1 prefix, because the XmlElement string indexer matches the qualified
            // name. That case falls through to the prefixed names below.
            XmlElement xmldoc2 = xmldoc.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["ReseptDokLegemiddel"];
            bool Old = false;
            if (xmldoc2 == null)
            {
                Old = true;
                // From here on, every lookup uses the qualified names with their fs: or m1:
                // prefix.
                xmldoc2 = xmldoc.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["m1:ReseptDokLegemiddel"];
                Forskrivning = "fs:Forskrivning";
                Legemiddelpakning = "fs:Legemiddelpakning";
                Bruk = "fs:Bruk";
                Antall = "m1:Antall";
                Varenr = "fs:Varenr";
                Reiterasjon = "m1:Reiterasjon";
                Atc = "fs:Atc";
                NavnFormStyrke = "fs:NavnFormStyrke";
            }
            // These indexers return null for missing elements, so on a message without one of
            // these elements this method throws NullReferenceException. GetFMdata guards most of
            // these lookups.
            strMT = xmldoc2[Forskrivning][Legemiddelpakning][Atc].Attributes["V"].Value;
            string strPN2 = xmldoc2[Forskrivning][Legemiddelpakning][Varenr].InnerText;
            bool Stat = xmldoc2[Forskrivning][Bruk].Attributes["V"].Value == "1";
            strMedicationSize = xmldoc2[Antall].InnerText;
            // The count is stored as Reiterasjon + 1. For example, a Reiterasjon of 0 gives 1.
            iDosage = int.Parse(xmldoc2[Reiterasjon].InnerText) + 1;


            strMedicationName = xmldoc2[Forskrivning][Legemiddelpakning][NavnFormStyrke].InnerText;
            if (strMedicationName.Length > 100) strMedicationName = strMedicationName.Remove(100);
            try
            {
                // This keeps the first two space-separated words of the name. With only one word,
                // Split returns a single element, index 1 throws, and the catch keeps just that
                // word.
                strMedicationFormUnit = strMedicationName.Split(' ')[0] + " " + strMedicationName.Split(' ')[1];
            }
            catch
            {
                strMedicationFormUnit = strMedicationName.Split(' ')[0];
            }
            if (strMedicationFormUnit.Length > 30) strMedicationFormUnit = strMedicationFormUnit.Remove(30);



            if (Stat) dtP = new DateTime(1900, 1, 1);

        }

        /// <summary>
        /// Builds the prescription SELECT. PatientID and CareProviderID are raw SQL condition
        /// fragments, not values. An empty string adds no condition. The chosen text depends on
        /// which document columns exist in the database at the time of the call.
        /// </summary>
        public static string GetQuery(string PatientID, string CareProviderID, DateTime FromDateFM, DateTime ToDateFM)
        {

            // Top1 is fixed to false, so neither query template below gets a TOP 1 clause.
            bool Top1 = false;

            // Both bounds are compared as 'yyyyMMdd' strings, which SQL Server reads as midnight.
            // A version created later on the ToDateFM day therefore falls outside the range.
            string FMWhere = @"WHERE (PrescriptionVersions.CreateTime>='" + FromDateFM.ToString("yyyyMMdd") + @"' AND PrescriptionVersions.CreateTime<='" + ToDateFM.ToString("yyyyMMdd") + @"')";
            // The fragment's placeholder word is rewritten to the column alias used in the join. A
            // fragment naming PatientID therefore ends up filtering on the XXX identity column.
            if (PatientID != "") FMWhere += " AND (" + PatientID.Replace("PatientID", "XXX") + ")";
            // Example: a fragment that tests CareProviderID against a value becomes the same test
            // against Users.UserName.
            if (CareProviderID != "") FMWhere += " AND (" + CareProviderID.Replace("CareProviderID", "Users.UserName") + ")";



            // The column aliases XMLData, XMLDataCompressed, Compression, XXX, FNR, StrengthValue
            // and the rest are the names GetFMdata reads. A change here must be matched there. The
            // INNER JOINs drop any prescription that lacks either identity type, a strength row or
            // an M1 document.
            string strSQL1 = @"SELECT " + (Top1 ? "TOP 1 " : "") + @"
                Users.UserName,
                Prescriptions.ATC,
                XXX.XXX,
                FNR.FNR,
                PrescriptionVersions.CreateTime,
                PrescriptionVersions.RecalledRfComment, --Reason for recalling (Seponering/Forny)
                PrescriptionVersions.RecalledRfDate, --Contains dates for Seponering and Forny
                PrescriptionVersions.ReplacedByNewHeadDate,
                PrescriptionVersions.PrescriptionType,
                PrescriptionVersions.Dssn,
                PrescriptionVersions.ReseptStatus,
                PrescriptionSortedStrength.StrengthValue,
                PrescriptionSortedStrength.StrengthUnit,
                Documents.data_uncompressed AS XMLData,
                Documents.data_compressed AS XMLDataCompressed,
                Prescriptions.MedicationId,
                Documents.Compression
                 FROM Prescriptions
                 INNER JOIN Treatments ON Prescriptions.TreatmentId=Treatments.Id
                INNER JOIN Patients ON Treatments.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as XXX FROM PatientIdents WHERE IdentityType like 'XXX') XXX ON XXX.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as FNR FROM PatientIdents WHERE IdentityType like 'FNR') FNR ON FNR.PatientId=Patients.Id
                 INNER JOIN PrescriptionVersions ON PrescriptionVersions.PrescriptionId=Prescriptions.Id 
                 INNER JOIN Users ON Users.Id=Prescriptions.RequestedBy
                 INNER JOIN PrescriptionSortedStrength ON PrescriptionSortedStrength.PrescriptionVersionsId=PrescriptionVersions.Id
                 INNER JOIN Documents ON Documents.Id = PrescriptionVersions.M1DocumentId AND Documents.Type = 'M1' " +
                       FMWhere + @" AND Prescriptions.IsDeleted is null AND prescriptionversions.IsActive = 1 
                AND PrescriptionVersions.PrescriptionType not like 'iRp' and not Prescriptions.LastVibItemId is NULL
                ORDER BY XXX.PatientId, PrescriptionVersions.CreateTime";


            // First probe: it checks whether a data_compressed column exists. ExecuteSQL returns
            // -1 on any failure, so an unreachable database fails every probe and ends in the
            // final else branch.
            string strSQLCheck = "SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('data_compressed')";
            // Each probe opens a new connection through ExecuteSQL, so building the query can cost
            // up to three extra round trips.
            int iCount = ExecuteSQL(strSQLCheck, GetFMConnectionString());
            // The checks run in this order: data_compressed, then DataCompressed, then a single
            // Data column. The first layout found decides the returned text.
            if (iCount > 0)
                return strSQL1;

            else if (ExecuteSQL("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('DataCompressed')", GetFMConnectionString()) > 0)
                return strSQL1.Replace("data_uncompressed", "DataUncompress").Replace("data_compressed", "DataCompressed");
            else if (ExecuteSQL("SELECT COUNT(*) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Documents' AND COLUMN_NAME IN('Data')", GetFMConnectionString()) > 0)
                return strSQL1.Replace(@"Documents.data_compressed AS XMLDataCompressed,", "").Replace("Documents.data_uncompressed", "Documents.Data").Replace("Documents.Compression", "'0' AS Compression");

            else
            {
                // This fallback names DataUncompressed and DataCompressed directly. It is returned
                // when none of the three probes found its column, including when the probes could
                // not run at all.
                string strSQL2 = @"SELECT  " + (Top1 ? "TOP 1 " : "") + @"
                Users.UserName,
                Prescriptions.ATC,
                XXX.XXX,
                FNR.FNR,
                PrescriptionVersions.CreateTime,
                PrescriptionVersions.RecalledRfComment, --Reason for recalling (Seponering/Forny)
                PrescriptionVersions.RecalledRfDate, --Contains dates for Seponering and Forny
                PrescriptionVersions.ReplacedByNewHeadDate,
                PrescriptionVersions.PrescriptionType,
                PrescriptionVersions.Dssn,
                PrescriptionVersions.ReseptStatus,
                PrescriptionSortedStrength.StrengthValue,
                PrescriptionSortedStrength.StrengthUnit,
                Documents.DataUncompressed AS XMLData,
                Documents.DataCompressed AS XMLDataCompressed,
                Prescriptions.MedicationId,
                Documents.Compression
                 FROM Prescriptions
                 INNER JOIN Treatments ON Prescriptions.TreatmentId=Treatments.Id
                INNER JOIN Patients ON Treatments.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as XXX FROM PatientIdents WHERE IdentityType like 'XXX') XXX ON XXX.PatientId=Patients.Id
                INNER JOIN (Select PatientID, IdentityValue as FNR FROM PatientIdents WHERE IdentityType like 'FNR') FNR ON FNR.PatientId=Patients.Id
                 INNER JOIN PrescriptionVersions ON PrescriptionVersions.PrescriptionId=Prescriptions.Id 
                 INNER JOIN Users ON Users.Id=Prescriptions.RequestedBy
                 INNER JOIN PrescriptionSortedStrength ON PrescriptionSortedStrength.PrescriptionVersionsId=PrescriptionVersions.Id
                 INNER JOIN Documents ON Documents.Id = PrescriptionVersions.M1DocumentId AND Documents.Type = 'M1' " +
                           FMWhere + @" AND Prescriptions.IsDeleted is null AND prescriptionversions.IsActive = 1 
                AND PrescriptionVersions.PrescriptionType not like 'iRp' and not Prescriptions.LastVibItemId is NULL
                ORDER BY XXX.PatientId, PrescriptionVersions.CreateTime";
                return strSQL2;

            }
        }





        /// <summary>
        /// Reads the first value of column a from table testg in a local database with Windows
        /// authentication, then unpacks it with DecompressData. The cast throws if the value is not
        /// a byte array.
        /// </summary>
        public static void Doooo()
        {
            SqlConnection conn = new SqlConnection(@"Data Source=(local);Initial Catalog=R4_40000;Integrated Security=SSPI");
            conn.Open();
            SqlCommand command = new SqlCommand("SELECT top 1 a FROM testg", conn);

            byte[] data = (byte[])command.ExecuteScalar();
            conn.Close();
            DecompressData(data);

        }
        /// <summary>
        /// Expects a 4-byte length prefix in the machine's byte order, followed by a GZip stream.
        /// It returns the decompressed bytes decoded as UTF-8. Data shorter than 4 bytes makes
        /// BitConverter throw.
        /// </summary>
        public static string DecompressData(byte[] data)
        {
            // GetFMdata passes this method's result straight to XmlDocument.LoadXml, so the
            // decoded text has to be the whole XML message.
            Encoding en = Encoding.UTF8;

            // This is a shortened version where no length checking is performed.
            using (var stream = new MemoryStream())
            {
                // first 4 bytes of the stream give you the size of the data before it was compressed
                int dataLength = BitConverter.ToInt32(data, 0);

                // write everything but first 4 bytes to the stream
                stream.Write(data, 4, data.Length - 4);

                // expand the byte array to the original length
                var buffer = new byte[dataLength];

                // Set the stream to the beginning and read it all out!
                stream.Position = 0;

                // With CompressionMode.Decompress the GZipStream reads from the MemoryStream, and
                // disposing it also disposes that inner stream.
                using (var gzip = new GZipStream(stream, CompressionMode.Decompress))
                {
                    int offset = 0;
                    int read;
                    // Read may return fewer bytes than requested, so the loop continues until the
                    // buffer is full or the stream ends. Example: with a prefix of 500 and a
                    // 104-byte input, the 100-byte body is inflated into a 500-byte buffer.
                    while (offset < buffer.Length && (read = gzip.Read(buffer, offset, buffer.Length - offset)) > 0)
                        offset += read;
                }

                // The whole buffer is decoded. If the stream ends before dataLength bytes, the
                // unfilled zero bytes become NUL characters in the string.
                return en.GetString(buffer);
            }


        }


        /// <summary>
        /// Loads the pack lookup first and then runs strSQL. It adds one row to returnTable for
        /// each result row that has XML data and an ATC code and whose dates pass the validity
        /// check. The same table is returned, and it must already contain every column assigned
        /// below.
        /// </summary>
        public static DataTable GetFMdata(DataTable returnTable, string strSQL)
        {
            // This maps a package number to "name#size unit". It is built once per call and later
            // used to override the name and pack size taken from the prescription XML.
            Dictionary<string, string> PackSizeDictionary = new Dictionary<string, string>();

            SqlConnection conn = new SqlConnection(GetFMConnectionString());
            try
            {
                conn.Open();
                string strMedicationName = "";
                string strMedicationFormUnit = "";
                string strMedicationSize = "";
                string strMedicationSizeUnit = "";
                // Only the current version (IsLatest = 1) of each package record is read.
                string sqlQueryStatement = @"SELECT [Xml] FROM [dbo].[FestRecords] where [TYPE] like 'OppfLegemiddelpakning' and IsLatest = 1";

                SqlCommand command = new SqlCommand(sqlQueryStatement, conn);
                using (SqlDataReader reader = command.ExecuteReader())
                {

                    while (reader.Read())
                    {
                        XmlDocument xmldoc = new XmlDocument();
                        string strFestRecord = "";
                        strFestRecord = reader[0].ToString();
                        xmldoc.LoadXml(strFestRecord);
                        // This takes the Legemiddelpakning child of the document's first node.
                        // Records without it are skipped without adding anything.
                        XmlElement OppfLegemiddelpakning = xmldoc.ChildNodes[0]["Legemiddelpakning"];
                        string packid = "";
                        strMedicationSize = "";
                        strMedicationSizeUnit = "";
                        strMedicationName = "";
                        strMedicationFormUnit = "";



                        if (OppfLegemiddelpakning != null)
                        {
                            packid = OppfLegemiddelpakning["Varenr"].InnerText;
                            strMedicationName = OppfLegemiddelpakning["NavnFormStyrke"].InnerText;
                            // The variable is reused for the Pakningsinfo child. A package with no
                            // Pakningsinfo gets no entry in the lookup.
                            OppfLegemiddelpakning = xmldoc.ChildNodes[0]["Legemiddelpakning"]["Pakningsinfo"];
                            if (OppfLegemiddelpakning != null)
                            {
                                strMedicationSize = OppfLegemiddelpakning["Pakningsstr"].InnerText;
                                strMedicationSizeUnit = OppfLegemiddelpakning["EnhetPakning"].Attributes["V"].Value;
                                // Example: a name "X tablett 25 mg", a size "30" and a unit code
                                // "stk" give "X tablett 25 mg#30 stk". The '#' is the separator
                                // split apart later.
                                strMedicationFormUnit = strMedicationName + @"#" + strMedicationSize + " " + strMedicationSizeUnit;
                                // Dictionary.Add throws ArgumentException if two records share a
                                // Varenr. That exception ends the method through the rethrow
                                // below.
                                PackSizeDictionary.Add(packid, strMedicationFormUnit);


                            }

                        }

                    }
                }



                // The caller's query runs on the same open connection, after the first reader has
                // been disposed.
                command = new SqlCommand(strSQL, conn);





                string fmPatientID = "";
                string userName = "";
                DateTime prescriptionDate = new DateTime(1900, 1, 1);
                DateTime stopDate = new DateTime(1900, 1, 1);
                string atcCode = "";
                strMedicationName = "";
                string strMedicationForm = "";
                strMedicationFormUnit = "";
                string strMedicationStrength = "";
                strMedicationSize = "";
                strMedicationSizeUnit = "";
                int intMedicationSize = 1;
                string packageID = "";
                int reiterationsPlusOne = 1;
                string currentDose = "";
                string dssn = "";
                string strBilKode = "";
                long SStartNr = 0;
                long SSluttNr = 0;
                // Allows up to one hour for the main query.
                command.CommandTimeout = 3600;


                // GoTop and GoBruk are only set, the first time a row has no ATC code or no Bruk
                // element. Nothing in this method reads them.
                bool GoTop = false;
                bool GoLegemiddelpakning = false;
                bool GoBruk = false;

                string FNR = "";
                string Gender = "";

                using (SqlDataReader reader = command.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Every per-row value is reset here, so nothing from the previous
                        // prescription leaks into this one when an element is missing.
                        reiterationsPlusOne = 1;
                        intMedicationSize = 1;
                        fmPatientID = "";
                        userName = "";
                        prescriptionDate = new DateTime(1900, 1, 1);
                        stopDate = new DateTime(1900, 1, 1);
                        atcCode = "";
                        strMedicationName = "";
                        strMedicationForm = "";
                        strMedicationFormUnit = "";
                        strMedicationStrength = "";
                        strMedicationSize = "";
                        packageID = "";
                        strMedicationSizeUnit = "";
                        intMedicationSize = 1;
                        strBilKode = "";
                        dssn = "";
                        SStartNr = 0;
                        SSluttNr = 0;

                        FNR = "";
                        Gender = "";




                        // StripNewlinesAndApostrophes is applied to each text field copied from
                        // the reader before it goes into the table.
                        if (reader["XXX"] != DBNull.Value) fmPatientID = StringManipulation.StripNewlinesAndApostrophes(reader["XXX"].ToString());

                        if (reader["FNR"] != DBNull.Value) FNR = StringManipulation.StripNewlinesAndApostrophes(reader["FNR"].ToString());

                        // An 11-character FNR is replaced by a coarse value. The ninth digit gives
                        // the gender. The seventh digit and the year pair decide the century. Day,
                        // month and the trailing digits are discarded. An FNR of any other length
                        // is stored as read, with an empty gender.
                        if (FNR.Length == 11)
                        {
                            // Get Gender
                            if (FNR.Substring(8, 1) == "1" | FNR.Substring(8, 1) == "3" | FNR.Substring(8, 1) == "5" | FNR.Substring(8, 1) == "7" | FNR.Substring(8, 1) == "9")
                            {
                                //Male
                                Gender = "M";

                            }
                            else
                            {
                                //Female
                                Gender = "F";

                            }

                            //Get Date

                            if ((FNR.Substring(6, 1) == "5" | FNR.Substring(6, 1) == "6" | FNR.Substring(6, 1) == "7" | FNR.Substring(6, 1) == "8" | FNR.Substring(6, 1) == "9") && !(FNR.Substring(6, 1) == "9" && string.CompareOrdinal(FNR.Substring(4, 2), "40") >= 0))
                            {

                                // Example: the year digits "05" with a seventh digit of 5 give
                                // "0101200500000". A seventh digit of 9 with year "45" fails the
                                // test above and takes the else branch, giving "0101194500000".
                                FNR = "010120" + FNR.Substring(4, 2) + "00000";

                            }
                            else
                            {
                                // Example: "15068512345" has '1' as its seventh digit, so it
                                // becomes "0101198500000". Its ninth digit is '3', which is odd,
                                // so the gender set above is "M".
                                FNR = "010119" + FNR.Substring(4, 2) + "00000";

                            }





                        }


                        if (reader["UserName"] != DBNull.Value) userName = StringManipulation.StripNewlinesAndApostrophes(reader["UserName"].ToString());
                        if (reader["CreateTime"] != DBNull.Value) prescriptionDate = Convert.ToDateTime(reader["CreateTime"]);

                        // Drops the time of day so that xDate holds only the calendar date.
                        prescriptionDate = new DateTime(prescriptionDate.Year, prescriptionDate.Month, prescriptionDate.Day);



                        XmlDocument FMdata = new XmlDocument();
                        string prescriptionXml = "";


                        // A Compression value of null or "0" means plain text in XMLData. A value
                        // of "1" means a length-prefixed GZip blob. In the third query layout,
                        // Compression is the constant '0'.
                        if ((reader["Compression"] == DBNull.Value || reader["Compression"].ToString() == "0") && reader["XMLData"] != DBNull.Value && reader["XMLData"].ToString().Length > 0)
                            prescriptionXml = reader["XMLData"].ToString();
                        else if (reader["Compression"] != DBNull.Value && reader["Compression"].ToString() == "1")
                        {
                            byte[] data = (byte[])reader["XMLDataCompressed"];
                            prescriptionXml = DecompressData(data);
                        }
                        else
                        {
                            // A row with neither usable plain text nor a compressed blob, or with
                            // some other Compression value, is skipped.
                            continue;
                        }

                        FMdata.LoadXml(prescriptionXml);


                        string Forskrivning = "Forskrivning";
                        string Legemiddelpakning = "Legemiddelpakning";
                        string Bruk = "Bruk";
                        string Antall = "Antall";
                        string Varenr = "Varenr";
                        string Reiterasjon = "Reiterasjon";
                        string Atc = "Atc";
                        string NavnFormStyrke = "NavnFormStyrke";
                        string PakningsinfoResept = "PakningsinfoResept";
                        // As in TestShit, it tries the plain name first and then the m1-prefixed
                        // one. If both are absent, the HasChildNodes call below throws
                        // NullReferenceException, and the rethrow sends that to the caller.
                        XmlElement reseptDokLegemiddel = FMdata.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["ReseptDokLegemiddel"];
                        if (reseptDokLegemiddel == null)
                        {
                            reseptDokLegemiddel = FMdata.ChildNodes[0]["Document"]["RefDoc"]["Content"]["Resept"]["m1:ReseptDokLegemiddel"];
                            Forskrivning = "fs:Forskrivning";
                            Legemiddelpakning = "fs:Legemiddelpakning";
                            Bruk = "fs:Bruk";
                            Antall = "m1:Antall";
                            Varenr = "fs:Varenr";
                            Reiterasjon = "m1:Reiterasjon";
                            Atc = "fs:Atc";
                            NavnFormStyrke = "fs:NavnFormStyrke";
                        }

                        if (reseptDokLegemiddel.HasChildNodes)
                        {

                            if (reseptDokLegemiddel[Forskrivning] != null)
                            {
                                if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning] != null)
                                {

                                    if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Atc] != null)
                                    {
                                        {
                                            atcCode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Atc].Attributes["V"].Value;

                                        }

                                    }

                                    if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept] != null)
                                    {
                                        if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["Pakningsstr"] != null)
                                        {
                                            strMedicationSizeUnit = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["Pakningsstr"].InnerText;
                                        }
                                        if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["EnhetPakning"] != null)
                                        {
                                            strBilKode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["EnhetPakning"].Attributes["V"].Value;
                                            strMedicationSizeUnit = strMedicationSizeUnit + " " + strBilKode;
                                        }
                                    }
                                }
                                else
                                {
                                    // If there is no Legemiddelpakning under Forskrivning, the
                                    // brand-product element is tried next. The variable keeps this
                                    // new name, so the later Varenr and NavnFormStyrke lookups
                                    // also read from the element found here.
                                    Legemiddelpakning = "LegemiddelMerkevare";
                                    if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning] != null)
                                    {

                                        if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Atc] != null)
                                        {
                                            atcCode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Atc].Attributes["V"].Value;

                                        }

                                        if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept] != null)
                                        {
                                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["Pakningsstr"] != null)
                                            {
                                                strMedicationSizeUnit = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["Pakningsstr"].InnerText;
                                            }
                                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["EnhetPakning"] != null)
                                            {
                                                strBilKode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][PakningsinfoResept]["EnhetPakning"].Attributes["V"].Value;
                                                strMedicationSizeUnit = strMedicationSizeUnit + " " + strBilKode;
                                            }
                                        }
                                    }
                                    else
                                    {

                                        //Mulig klump av gammal info her
                                        Legemiddelpakning = "Legemiddelpakning";
                                        // The last fallback uses the unprefixed Legemiddelpakning
                                        // together with unprefixed child names. This covers
                                        // prefixed documents whose inner elements carry no prefix.
                                        if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning] != null)
                                        {

                                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["Atc"] != null)
                                            {
                                                atcCode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["Atc"].Attributes["V"].Value;

                                            }

                                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["PakningsinfoResept"] != null)
                                            {
                                                if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["PakningsinfoResept"]["Pakningsstr"] != null)
                                                {
                                                    // In all three branches, strMedicationSizeUnit is
                                                    // the pack size text plus the EnhetPakning V code.
                                                    // Example: "30" and "stk" give "30 stk".
                                                    strMedicationSizeUnit = reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["PakningsinfoResept"]["Pakningsstr"].InnerText;
                                                }
                                                if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["PakningsinfoResept"]["EnhetPakning"] != null)
                                                {
                                                    strBilKode = reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["PakningsinfoResept"]["EnhetPakning"].Attributes["V"].Value;
                                                    strMedicationSizeUnit = strMedicationSizeUnit + " " + strBilKode;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }


                        // A row whose ATC code could not be found produces no table row.
                        if (atcCode == "")
                        {
                            if (!GoTop)
                            {
                                
                                GoTop = true;
                            }
                        }

                        else
                        {

                            string strPN2 = "";
                            // If Legemiddelpakning holds the fallback name and that element was
                            // not found, this indexer chain throws NullReferenceException. The
                            // rethrow below passes it on.
                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Varenr] != null)
                            {
                                strPN2 = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][Varenr].InnerText;
                            }
                            else
                            {
                                if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["Varenr"] != null)
                                {
                                    strPN2 = reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["Varenr"].InnerText;
                                }
                            }
                            // Status

                            bool Stat = false;
                            bool GoStat = false;
                            if (reseptDokLegemiddel.HasChildNodes)
                            {
                                if (reseptDokLegemiddel[Forskrivning] != null)
                                {
                                    if (reseptDokLegemiddel[Forskrivning][Bruk] != null)
                                    {
                                        // Stat is true only when the Bruk V attribute is exactly
                                        // "1". A missing Bruk leaves it false, and the row is
                                        // written as not standing.
                                        Stat = reseptDokLegemiddel[Forskrivning][Bruk].Attributes["V"].Value == "1";
                                        GoStat = true;
                                    }
                                }
                            }
                            if (!GoStat)
                            {
                                if (!GoBruk)
                                {
                                    
                                    GoBruk = true;
                                }
                            }
                            
                            // Antall and Reiterasjon are required: if either element is missing
                            // this throws, and int.Parse throws on non-integer text. Both end the
                            // whole call, not just this row.
                            strMedicationSize = reseptDokLegemiddel[Antall].InnerText;
                            // Example: a Reiterasjon of 2 gives 3 here, and the REIT column later
                            // gets 3 - 1 = 2.
                            reiterationsPlusOne = int.Parse(reseptDokLegemiddel[Reiterasjon].InnerText) + 1;

                            if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning][NavnFormStyrke] != null)
                            {
                                strMedicationName = reseptDokLegemiddel[Forskrivning][Legemiddelpakning][NavnFormStyrke].InnerText;
                            }
                            else
                            {
                                if (reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["NavnFormStyrke"] != null)
                                {
                                    strMedicationName = reseptDokLegemiddel[Forskrivning][Legemiddelpakning]["NavnFormStyrke"].InnerText;
                                }
                            }

                            // This 100-character limit applies only to the name read from the XML.
                            // A name from the pack lookup is cut to 30 characters just before it
                            // is stored.
                            if (strMedicationName.Length > 100) strMedicationName = strMedicationName.Remove(100);
                            try
                            {
                                strMedicationFormUnit = strMedicationName.Split(' ')[0] + " " + strMedicationName.Split(' ')[1];
                            }
                            catch
                            {
                                strMedicationFormUnit = strMedicationName.Split(' ')[0];
                            }
                            if (strMedicationFormUnit.Length > 30) strMedicationFormUnit = strMedicationFormUnit.Remove(30);



                            // Stat only keeps the placeholder stop date set at the top of the
                            // loop. A recall comment below can still replace it.
                            if (Stat) stopDate = new DateTime(1900, 1, 1);

                            if (reader["RecalledRfComment"] != DBNull.Value)
                            {
                                string seponert = reader["RecalledRfComment"].ToString();
                                // "Seponering" takes RecalledRfDate. "Forny" prefers
                                // ReplacedByNewHeadDate and falls back to RecalledRfDate. Any
                                // other comment leaves the placeholder. The DateTime cast throws
                                // if the chosen column is DBNull.
                                if (seponert == "Seponering") stopDate = (DateTime)reader["RecalledRfDate"];
                                else if (seponert == "Forny" && reader["ReplacedByNewHeadDate"] != DBNull.Value) stopDate = (DateTime)reader["ReplacedByNewHeadDate"];
                                else if (seponert == "Forny" && reader["RecalledRfDate"] != DBNull.Value) stopDate = (DateTime)reader["RecalledRfDate"];

                                // Drops the time of day, as is done for the prescription date.
                                stopDate = new DateTime(stopDate.Year, stopDate.Month, stopDate.Day);
                            }

                            if (reader["medicationID"] != DBNull.Value)
                            {
                                // MedicationId is the key into PackSizeDictionary below and is
                                // stored as PkID.
                                packageID = reader["medicationID"].ToString();
                            }
                            

                            if (StringManipulation.IsNumeric(strPN2))
                            {
                                SStartNr = long.Parse(strPN2);
                            }


                              



                            try
                            {
                                // A pack count that is not an integer, or is zero, becomes 1.
                                // TryParse does not throw, so the catch never runs for this line.
                                if (!int.TryParse(strMedicationSize, out intMedicationSize)) intMedicationSize = 1;
                                if (intMedicationSize == 0) intMedicationSize = 1;
                            }
                            catch (Exception ee)
                            {
                            }
                            


                            // Example: a StrengthValue of "25" and a StrengthUnit of "mg" give
                            // Strength "25mg" and form "mg". Both are then cut to 20 characters.
                            if (reader["StrengthValue"] != DBNull.Value) strMedicationStrength = StringManipulation.StripNewlinesAndApostrophes(reader["StrengthValue"].ToString().Trim());
                            strMedicationForm = strMedicationStrength;
                            if (reader["StrengthUnit"] != DBNull.Value) strMedicationForm = StringManipulation.StripNewlinesAndApostrophes(reader["StrengthUnit"].ToString());
                            strMedicationStrength = strMedicationStrength + strMedicationForm;
                            if (strMedicationStrength.Length > 20) strMedicationStrength = strMedicationStrength.Substring(0, 20);
                            if (strMedicationForm.Length > 20) strMedicationForm = strMedicationForm.Substring(0, 20);

                            // Reiterasjon + 1 can only be 0 when Reiterasjon is -1. That case is
                            // lifted to 1, which gives a REIT of 0.
                            if (reiterationsPlusOne == 0) reiterationsPlusOne = 1;


                            if (reader["Dssn"] != DBNull.Value) dssn = StringManipulation.StripNewlinesAndApostrophes(reader["Dssn"].ToString().Trim());
                            if (dssn.Length > 20) dssn = dssn.Substring(0, 20);
                            currentDose = "0";


                            // ValidSQLDateTime is applied to both dates. A row is added only when
                            // both pass.
                            if (StringManipulation.ValidSQLDateTime(prescriptionDate) && StringManipulation.ValidSQLDateTime(stopDate))
                            {
                                string strMassCompFound = "";
                                string strMassCompSizeFound = "";
                                // When MedicationId matches a package number from FestRecords, the
                                // lookup's name and pack size replace the values from the XML, but
                                // only if those values are non-empty.
                                if (PackSizeDictionary.ContainsKey(packageID))
                                {
                                    string strMassComp = PackSizeDictionary[packageID].ToString();
                                    // Entries are built as name + "#" + size. A name that itself
                                    // contains '#' would split early and move part of the name
                                    // into the size.
                                    strMassCompFound = strMassComp.Split('#')[0];
                                    strMassCompSizeFound = strMassComp.Split('#')[1];
                                    if (strMassCompFound != "") strMedicationName = strMassCompFound;
                                    if(strMassCompSizeFound != "") strMedicationSizeUnit = strMassCompSizeFound;
                                }


                                

                                // NewRow follows returnTable's schema, so every column assigned
                                // below must already exist there, or the assignment throws
                                // ArgumentException.
                                DataRow toInsert = returnTable.NewRow();
                                toInsert["PatientID"] = fmPatientID; //*
                                toInsert["xDate"] = prescriptionDate; //*
                                toInsert["CareProviderID"] = userName; //*
                                // The user name fills both CareProviderID and Signature.
                                toInsert["Signature"] = userName; //*
                                toInsert["ATC"] = atcCode; //*
                                toInsert["PkID"] = packageID; // produktnr
                                toInsert["REIT"] = reiterationsPlusOne - 1; //*
                                // REIT is reiterationsPlusOne - 1, and never below 0.
                                if (reiterationsPlusOne - 1 < 1) toInsert["REIT"] = 0;
                                if (strMedicationName.Length > 30) strMedicationName = strMedicationName.Substring(0, 30);

                                toInsert["MedText"] = strMedicationName;
                                toInsert["MedType"] = "";

                                toInsert["Strength"] = strMedicationStrength; //*

                                toInsert["PkSize"] = strMedicationSizeUnit;
                                toInsert["PkNum"] = intMedicationSize; //*
                                toInsert["RefCode"] = "";
                                toInsert["DSSN"] = dssn;
            

                                // ContactID is always -1, and MedType and RefCode are always empty
                                // for these rows.
                                toInsert["ContactID"] = -1; //*
                                // Standing is stored as the text "True" or "False" from
                                // bool.ToString.
                                toInsert["Standing"] = Stat.ToString(); //*
                                toInsert["FNR"] = FNR;
                                toInsert["Gender"] = Gender;



                                returnTable.Rows.Add(toInsert);





                            }
                        }
                    }
                }
            }

            catch (Exception)
            {
                // Every exception, whether from the pack lookup, XML parsing or a required
                // element, reaches the caller. Rows added before the failure stay in returnTable.
                throw;
            }
            return returnTable;
        }



        /// <summary>
        /// Runs a single-value query and returns its result as an int, or -1 when anything fails.
        /// The unboxing cast only succeeds for an Int32 result such as COUNT(*), so a bigint or
        /// null result also yields -1.
        /// </summary>
        public static int ExecuteSQL(string SQLQuery, string raveConnectionString)
        {
            SqlConnection conn = new SqlConnection(raveConnectionString);
            SqlCommand command = new SqlCommand(SQLQuery, conn);
            int strReadSQL = -1;
            try
            {
                // This is 10800 seconds, or three hours.
                command.CommandTimeout = (60 * 60 * 3);
                conn.Open();
                strReadSQL = (int)command.ExecuteScalar();
            }
            catch (Exception ee)
            {
            }
            finally
            {
                conn.Close();
                // The connection is disposed in finally, including when the query failed.
                conn.Dispose();
            }
            return strReadSQL;
        }


        /// <summary>
        /// Returns true for any text that float.TryParse accepts under the current culture, so
        /// decimal and exponent forms count. Null and empty strings give false.
        /// </summary>
        public static bool IsNumeric(string s)
        {
            float output;
            return float.TryParse(s, out output);
        }


    }


}

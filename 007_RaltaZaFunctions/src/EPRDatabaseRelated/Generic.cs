/*
 * Gathers a patient's electronic record from one of several record-system databases into a DataSet
 * and writes it out as XML. GetPatientRecords first gets an OLE DB and an ODBC connection for the
 * chosen EPR type, each checked by opening and closing it once. It then passes both connections
 * and a growing DataSet through a fixed series of per-category loaders, once for each patient
 * condition. WriteToXMLfile turns the resulting tables into nested elements and runs every value
 * through CleanInvalidXmlChars. ResolveEPRcaptionString maps a '#'-separated caption to a patient
 * ID, care-provider ID and signature by matching names against the loaded care-provider and
 * patient rows.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Data.Odbc;
using System.Xml;
using System.Text.RegularExpressions;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Apart from the public instance field Avbryt, every member is static, so the methods share no
    /// state and communicate only through parameters and return values.
    /// </summary>
    public class Generic
    {
        #region fields
        public bool Avbryt = false;

        #endregion

        #region Databaseconnections

        /// <summary>
        /// PatientID is treated as a filter expression, not a bare ID: it may hold several
        /// "PatientID=..." conditions joined by "or". Each condition gets its own DataSet, and
        /// later sets are merged into the first. The result is null when PatientID yields no
        /// non-empty parts.
        /// </summary>
        public static DataSet GetPatientRecords(Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID, string CareProviderHPR, DateTime FromDate, DateTime ToDate, string Argument, string DatabaseLocation, string DatabaseName, string usr, string pwd)
        {
            // Both connections are created up front and handed to every loader. For an EPR type
            // that the connection setup does not handle, the connection is null, and the loaders
            // receive null.
            OleDbConnection connOleDb = SetOleDbconnection(EPRsystem, DatabaseLocation, DatabaseName, usr, pwd);
            OdbcConnection connOdbc = SetOdbcConnection(EPRsystem, DatabaseLocation, DatabaseName, usr, pwd);

            string[] PIDs = null;
            // Lowercasing first lets the split catch "OR", "Or" and "or" alike. For example,
            // "(PatientID=12 OR PatientID=15)" becomes "(patientid=12 " and " patientid=15)".
            PIDs = PatientID.ToLower().Split(new string[] { "or" }, StringSplitOptions.RemoveEmptyEntries); ;
            DataSet EPRrecords = null;

            for (int i = 0; i < PIDs.Length; i++)
            {
                // Restores the column name's casing, strips the parentheses and trims the spaces.
                // The two parts from the example above become "PatientID=12" and "PatientID=15".
                PatientID = PIDs[i].Replace("patientid", "PatientID").Replace("(", "").Replace(")", "").Trim();

                DataSet EPRdataset = new DataSet("EPRtables");

                // Care-provider data does not depend on the patient, so it is loaded only on the
                // first pass. Later datasets get it through the merge.
                if (EPRrecords == null)
                    EPRdataset = CareProvider.GetCareProviderData(EPRsystem, CareProviderHPR, CareProviderID, FromDate, ToDate, connOleDb, connOdbc, EPRdataset);
                // Each loader takes the DataSet and returns it. The call order therefore decides
                // the order in which tables are added, and that is the order in which
                // WriteToXMLfile later writes them.
                EPRdataset = Patient.GetPatientData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, connOleDb, connOdbc, EPRdataset, false);
                EPRdataset = PatientHistory.GetPatientHistoryData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Contact.GetContactData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Product.GetProductData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Diagnose.GetDiagnoseData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = PatientNote.GetPatientNoteData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Prescription.GetPrescriptionData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = StandingPrescription.GetStandingPrescriptionData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Analysis.GetAnalysisData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = SickLeave.GetSickLeaveData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Correspondence.GetCorrespondenceLog(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Correspondence.GetCorrespondenceReferral(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Correspondence.GetCorrespondenceForm(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);
                EPRdataset = Correspondence.GetCorrespondenceLetter(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, EPRdataset);

                // DataSet.Merge adds rows to tables that share a name in the first DataSet, so
                // repeated categories from later patients accumulate in the same tables.
                if (EPRrecords == null) EPRrecords = EPRdataset;
                else EPRrecords.Merge(EPRdataset);
            }
            return EPRrecords;
    }

    /// <summary>
    /// Returns a closed OleDbConnection whose connection string has just opened successfully;
    /// callers must open it again themselves. Each EPR type tries its login options in turn and
    /// falls back to the next when Open throws. When the last option fails, a message box shows the
    /// exception and null is returned. EPR types without a case return null without showing a
    /// message.
    /// </summary>
    public static OleDbConnection SetOleDbconnection(Enumerations.EPRtypes EPRsystem, string DatabaseLocation, string DatabaseName, string usr, string pwd)
    {
        OleDbConnection connOleDb = null;

        try
        {
            switch (EPRsystem)
            {
                case Enumerations.EPRtypes.WinMed3:
                {
                    string connOleDbStr = "Provider=SQLOLEDB;Data Source="+DatabaseLocation+";Initial Catalog="+DatabaseName+";User Id=valnevik_user;Password=<password>;";
                    try
                    {
                        connOleDb = new OleDbConnection(connOleDbStr);
                        // Opening and then closing right away only checks that the provider,
                        // server and login are accepted. If Open throws, control goes to the
                        // catch, which builds the next candidate connection.
                        if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                            connOleDb.Open();

                        if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                            connOleDb.Close();
                    }catch (Exception)
                    {
                        try
                        {
                            // The fallback uses Windows integrated security instead of a fixed SQL
                            // login.
                            connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation + ";Initial Catalog=" + DatabaseName + ";Integrated Security=SSPI;";
                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();
                        }
                        catch (Exception err)
                        {
                            MessageBox.Show("Får ikke satt opp forbindelse til CGM databasen. Teknisk feilmelding: " + err.ToString());
                            return null;
                        }
                    }
                    break;

                    }
                case Enumerations.EPRtypes.Opus:
                    {
                        string connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation + ";Initial Catalog=" + DatabaseName + ";User Id=sa;Password=<password>";
                        try
                        {
                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();
                        }
                        catch (Exception)
                        {
                            // After the fixed account fails, integrated security is tried, and the
                            // same integrated-security string is tried once more before the error
                            // message is shown.
                            try
                            {
                                connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation + ";Initial Catalog=" + DatabaseName + ";Integrated Security=SSPI;";
                                connOleDb = new OleDbConnection(connOleDbStr);
                                if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                    connOleDb.Open();

                                if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                    connOleDb.Close();

                            }
                            catch (Exception)
                            {
                                try
                                {
                                    connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation + ";Initial Catalog=" + DatabaseName + ";Integrated Security=SSPI;";
                                    connOleDb = new OleDbConnection(connOleDbStr);
                                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                        connOleDb.Open();

                                    if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                        connOleDb.Close();
                                }
                                catch (Exception err)
                                {
                                    MessageBox.Show("Får ikke satt opp forbindelse til Opus databasen. Teknisk feilmelding: " + err.ToString());
                                    return null;
                                }
                            }

                        }

                        break;
                    }
                case Enumerations.EPRtypes.Infodoc:
                {
                    // The Infodoc case returns from inside every branch rather than using break,
                    // because C# forbids falling through into the next case. The login order is a
                    // fixed account, then sa with a value built from DatabaseName, then the
                    // caller's usr/pwd, and finally integrated security.
                    string connOleDbStr = "";
                    //start connecting...
                    try
                    {  
                        //try standard login with standard password
                        connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation + ";Initial Catalog=" + DatabaseName + ";Connect Timeout=30;User Id=IDUSER;Password=<password>;";
                        connOleDb = new OleDbConnection(connOleDbStr);
                        if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                            connOleDb.Open();

                        if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                            connOleDb.Close();

                        return connOleDb;
                    }
                    catch (Exception)
                    {
                        try
                        {
                            //try sa login with standard password
                            connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation +
                                           ";Initial Catalog=" + DatabaseName +
                                           ";Connect Timeout=30;User Id=sa;Password=" + DatabaseName + "!;";
                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();

                            return connOleDb;
                        }
                        catch (Exception)
                        {
                            try
                            {
                                // This is the only branch in the method that uses the usr and pwd
                                // parameters. Every other case uses fixed logins or integrated
                                // security.
                                connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation +
                                               ";Initial Catalog=" + DatabaseName +
                                               ";Connect Timeout=30;User Id=" + usr +
                                               ";Password=" + pwd + ";";

                                connOleDb = new OleDbConnection(connOleDbStr);
                                if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                    connOleDb.Open();

                                if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                    connOleDb.Close();

                                return connOleDb;
                            }
                            catch (Exception)
                            {
                                try
                                {
                                    //try windows authentication
                                    connOleDbStr = "Provider=SQLOLEDB;Data Source=" + DatabaseLocation +
                                           ";Initial Catalog=" + DatabaseName +
                                           ";Connect Timeout=30;Integrated Security=SSPI;";

                                    connOleDb = new OleDbConnection(connOleDbStr);
                                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                        connOleDb.Open();

                                    if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                        connOleDb.Close();

                                    return connOleDb;
                                }
                                catch (Exception err)
                                {
                                    MessageBox.Show("Får ikke satt opp forbindelse til Plenario databasen. Teknisk feilmelding: " + err.ToString());
                                    return null;
                                }
                            }

                        }

                    }
                }

                case Enumerations.EPRtypes.Winmed2:
                    {
                        try
                        {
                            // The Visual FoxPro OLE DB provider takes DatabaseLocation as its data
                            // source and needs no catalog or login. The read mode with "Share Deny
                            // None" does not lock out other users of the same files.
                            string connOleDbStr = "Provider=VFPOLEDB.1;Data Source=" +
                                                 DatabaseLocation +
                                                 ";Mode=Read|Share Deny None;Collating Sequence=general";

                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();
                        }
                        catch (Exception err)
                        {
                            MessageBox.Show("Får ikke satt opp forbindelse til Winmed2 databasen. Teknisk feilmelding: " + err.ToString());
                            return null;
                        }

                        break;
                    }
                case Enumerations.EPRtypes.SystemX:
                    {
                        // Unlike the SQL Server cases, this provider takes DatabaseName as its
                        // data source and ignores DatabaseLocation. A second fixed account is
                        // tried if this one is rejected.
                        string connOleDbStr = "Provider=Lcpi.IBPROVIDER;Data Source=" + DatabaseName +
                                              ";User ID=READIT;Password=<password>;Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252";
                        try
                        {
                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();
                        }
                        catch (Exception)
                        {
                            connOleDbStr = "Provider=Lcpi.IBPROVIDER;Data Source=" + DatabaseName +
                                           ";User ID=DBREAD;Password=<password>;Auto_commit=True;ctype=NONE;unicode_mode=true;ctype_none=WIN1252";
                            try
                            {
                                connOleDb = new OleDbConnection(connOleDbStr);
                                if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                    connOleDb.Open();

                                if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                    connOleDb.Close();
                            }
                            catch (Exception err)
                            {
                                MessageBox.Show("Får ikke satt opp forbindelse med SystemX databasen. Teknisk feilmelding: " + err.ToString());
                                return null;
                            }
                        }
                        break;
                    }
                case Enumerations.EPRtypes.Vision:
                    {
                        // DatabaseLocation serves as the Oracle data source name. There is only
                        // one login option, so any failure goes straight to the message box.
                        string connOleDbStr = "Provider=OraOLEDB.Oracle; Data Source=" + DatabaseLocation + ";User Id=interfaceversion001; Password=<password>;";
                        try
                        {
                            connOleDb = new OleDbConnection(connOleDbStr);
                            if (connOleDb.State.Equals(System.Data.ConnectionState.Closed))
                                connOleDb.Open();

                            if (connOleDb.State.Equals(System.Data.ConnectionState.Open))
                                connOleDb.Close();

                        }
                        catch (Exception err)
                        {
                            MessageBox.Show("Får ikke satt opp forbindelse til Vision databasen. Teknisk feilmelding: " + err.ToString());
                            return null;
                        }
                        break;
                    }

            }
        }
        catch (Exception err)
        {
            // Catches failures that occur outside the per-case try blocks, such as building a
            // connection string. It reports them with the same kind of message and returns null.
            MessageBox.Show("Får ikke satt opp forbindelse til journaldatabasen. Teknisk feilmelding: " + err.ToString());
            return null;
        }

        return connOleDb;
    }


    /// <summary>
    /// Only the Vision type gets an ODBC connection, opened and closed once as a check. All other
    /// types return null. Any exception is swallowed: if Open throws, the connection object already
    /// created is returned in its closed state.
    /// </summary>
    public static OdbcConnection SetOdbcConnection(Enumerations.EPRtypes EPRsystem, string DatabaseLocation, string DatabaseName, string usr, string pwd)
    {
        OdbcConnection connOdbc = null;
        try
        {
                switch (EPRsystem)
                {
                    case Enumerations.EPRtypes.Vision:
                        {
                            string connOdbcStr = "Driver={Microsoft ODBC for Oracle};" +
                                                 "CONNECTSTRING=" + DatabaseLocation + ";uid=interfaceversion001;pwd=<password>";
                            connOdbc = new OdbcConnection(connOdbcStr);
                            if (connOdbc.State.Equals(System.Data.ConnectionState.Closed))
                                connOdbc.Open();

                            if (connOdbc.State.Equals(System.Data.ConnectionState.Open))
                                connOdbc.Close();
                            break;
                        }
                }
        }
        catch (Exception)
        {

        }


        return connOdbc;
    }
        
        #endregion

    /// <summary>
    /// Writes a PatientEPR root element and, for each table, one element per row named after the
    /// table, with one child element per column. Tables in the recognised list are wrapped in a
    /// plural container element. Tables outside it, such as patient or care-provider tables, have
    /// their rows written directly under the root. Returns true on success, and any exception from
    /// the writer is rethrown to the caller.
    /// </summary>
    public static bool WriteToXMLfile(Enumerations.EPRtypes EPRsystem, DataSet EPRtables, string fileName)
    {
        try
        {
            using (XmlWriter writer = XmlWriter.Create(fileName))
            {
                writer.WriteStartDocument();
                writer.WriteStartElement("PatientEPR");

                // Tables are written in the DataSet's own order, which follows the order of the
                // loader calls in GetPatientRecords.
                foreach (DataTable dt in EPRtables.Tables)
                {
                    // Opening a container compares the table name in lower case. For instance, a
                    // table named "Contact" opens a "Contacts" element before its first row.
                    if(dt.TableName.ToLower() == "contact") writer.WriteStartElement("Contacts");
                    if(dt.TableName.ToLower() == "product") writer.WriteStartElement("Products");
                    if(dt.TableName.ToLower() == "diagnose") writer.WriteStartElement("Diagnoses");
                    if(dt.TableName.ToLower() == "patientnote") writer.WriteStartElement("PatientNotes");
                    if(dt.TableName.ToLower() == "prescription") writer.WriteStartElement("Prescriptions");
                    if(dt.TableName.ToLower() == "standingprescription") writer.WriteStartElement("StandingPrescriptions");
                    if(dt.TableName.ToLower() == "analysis") writer.WriteStartElement("Analyses");
                    if (dt.TableName.ToLower() == "sickleave") writer.WriteStartElement("SickLeaves");
                    if (dt.TableName.ToLower() == "correspondencelog") writer.WriteStartElement("CorrespondenceLogs");
                    if (dt.TableName.ToLower() == "correspondencereferral") writer.WriteStartElement("CorrespondenceReferrals");
                    if (dt.TableName.ToLower() == "correspondenceform") writer.WriteStartElement("CorrespondenceForms");
                    if (dt.TableName.ToLower() == "correspondenceletter") writer.WriteStartElement("CorrespondenceLetters");


                    // A table with no rows still gets its container element, which is then written
                    // empty.
                    foreach (DataRow dr in dt.Rows)
                    {
                        writer.WriteStartElement(dt.TableName);
                        foreach (DataColumn dc in dr.Table.Columns)
                        {
                            try
                            {
                                // A column name becomes an element name, so it must be a valid XML
                                // name or XmlWriter throws. DBNull values turn into empty strings
                                // through ToString, which gives an empty element.
                                writer.WriteElementString(dc.ColumnName, CleanInvalidXmlChars(dr[dc.ColumnName].ToString()));
                            }
                            catch (Exception)
                            {
                                throw;
                            }
                        }
                        try
                        {
                            writer.WriteEndElement();
                        }
                        catch (Exception)
                        {
                            throw;
                        }
                    }
                    // Closing a container compares the exact table name, not the lowercased one.
                    // Each pair of opening and closing checks must cover the same tables so that
                    // every container opened is also closed.
                    if(dt.TableName=="Contact") writer.WriteEndElement();
                        if(dt.TableName=="Product") writer.WriteEndElement();
                        if(dt.TableName=="Diagnose") writer.WriteEndElement();
                        if(dt.TableName=="PatientNote") writer.WriteEndElement();
                        if(dt.TableName=="Prescription") writer.WriteEndElement();
                        if(dt.TableName=="StandingPrescription") writer.WriteEndElement();
                        if(dt.TableName=="Analysis") writer.WriteEndElement();
                        if(dt.TableName=="SickLeave") writer.WriteEndElement();
                        if (dt.TableName == "CorrespondenceLog") writer.WriteEndElement();
                        if (dt.TableName == "CorrespondenceReferral") writer.WriteEndElement();
                        if (dt.TableName == "CorrespondenceForm") writer.WriteEndElement();
                        if (dt.TableName == "CorrespondenceLetter") writer.WriteEndElement();
                }
                // Closes the PatientEPR root element. Disposing the writer at the end of the using
                // block flushes the output to fileName.
                writer.WriteEndElement();
                writer.WriteEndDocument();
            }
            return true;
        }
        catch (Exception)
        {
            throw;
        }
    }

    public static string CleanInvalidXmlChars(string text)
    {  
        // From xml spec valid chars: 
        // #x9 | #xA | #xD | [#x20-#xD7FF] | [#xE000-#xFFFD] | [#x10000-#x10FFFF]  
        // any Unicode character, excluding the surrogate blocks, FFFE, and FFFF. 
        string re = @"[^\x09\x0A\x0D\x20-\uD7FF\uE000-\uFFFD\uD800-\uDFFF]";
        return Regex.Replace(text, re, "");
    }

    /// <summary>
    /// Returns an array of exactly three entries: the patient ID, the care provider's internal ID
    /// and the signature. Each entry stays an empty string when nothing matches, and also for every
    /// EPR type except Infodoc. If several rows match, the last one wins.
    /// </summary>
    public static string[] ResolveEPRcaptionString(Enumerations.EPRtypes EPRsystem, string argumentString, OleDbConnection connOleDb)
    {
        string[] retValue = new string[3];
        string HPR = "";
        string SignString = "";
        string PasientID = "";

        // Field 0 of the caption is never read. The Infodoc branch needs at least five fields,
        // otherwise the indexing below throws IndexOutOfRangeException.
        string[] infodocCaption = argumentString.Split(new char[] {'#'});
        if (EPRsystem == Enumerations.EPRtypes.Infodoc)
        {
            string signeringstekst = infodocCaption[1];
            string patient = infodocCaption[2];
            string fdato = infodocCaption[3];
            string ident = infodocCaption[4].Trim();

            // The last space-separated word is taken as the last name, and the earlier words,
            // joined by single spaces, as the first name. For example, "Aa Bb Cc" gives last name
            // "Cc" and first name "Aa Bb".
            string[] nameParts = signeringstekst.Split(new char[] {' '});
            string CareProviderLastName = nameParts[nameParts.Length - 1];
            int j = 0;
            string CareProviderFirstName = "";
            while (j < nameParts.Length - 1)
            {
                CareProviderFirstName = CareProviderFirstName + nameParts[j] + " ";
                j++;
            }
            CareProviderFirstName = CareProviderFirstName.TrimEnd();

            DataSet dsoleDb = new DataSet();
            // Empty IDs are passed so that the full care-provider list is loaded. Tables[0] is
            // assumed to be the care-provider table.
            dsoleDb = CareProvider.GetCareProviderData(EPRsystem, "", "", DateTime.Today, DateTime.Today, connOleDb, null, dsoleDb);

            foreach (DataRow dr in dsoleDb.Tables[0].Rows)
            {
                if (dr["LastName"].ToString().ToLower() == CareProviderLastName.ToLower())
                {
                    // Names are compared without regard to case. Replace collapses each double
                    // space once, so a stored "aa  bb" matches the first name "aa bb" built from
                    // the caption.
                    if (dr["FirstName"].ToString().ToLower().Replace("  ", " ") == CareProviderFirstName.ToLower())
                    {
                        HPR = dr["InternalCareProviderID"].ToString();
                        SignString = dr["Signature"].ToString();
                    }
                }
            }

            dsoleDb = new DataSet();
            // The date of birth is passed as a filter expression, with single quotes doubled so
            // that the value stays inside its quoted literal. Only patients with that date come
            // back in Tables[0].
            dsoleDb = Patient.GetPatientData(EPRsystem, "DOB='" + fdato.Replace("'", "''") + "'", "", DateTime.Today,
                                             DateTime.Today, connOleDb, null, dsoleDb, false);

            foreach (DataRow dr in dsoleDb.Tables[0].Rows)
            {
                // A five-character ident is compared exactly with PersonalID. Any other length
                // makes the patient's full name from the caption the key.
                if (ident.Length == 5)
                {
                    if (dr["PersonalID"].ToString() == ident)
                    {
                        PasientID = dr["PatientID"].ToString();
                    }
                }
                else
                {
                    // The patient's name is split with the same last-word rule as the care
                    // provider's. The reused care-provider variables now hold the patient's names,
                    // and the split is recomputed for every row.
                    nameParts = patient.Split(new char[] {' '});
                    CareProviderLastName = nameParts[nameParts.Length - 1];
                    j = 0;
                    CareProviderFirstName = "";
                    while (j < nameParts.Length - 1)
                    {
                        CareProviderFirstName = CareProviderFirstName + nameParts[j] + " ";
                        j++;
                    }
                    CareProviderFirstName = CareProviderFirstName.TrimEnd();

                    if (dr["LastName"].ToString().ToLower() == CareProviderLastName.ToLower())
                    {
                        if (dr["FirstName"].ToString().ToLower().Replace("  ", " ") == CareProviderFirstName.ToLower())
                        {
                            PasientID = dr["PatientID"].ToString();
                        }
                    }
                }

            }

        }
        // The fixed positions are 0 for the patient ID, 1 for the care provider's internal ID and
        // 2 for the signature, and callers index the array by these positions.
        retValue[0] = PasientID;
        retValue[1] = HPR;
        retValue[2] = SignString;

        return retValue;
    }
    
    }
}

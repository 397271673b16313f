/*
 * Builds one SQL query per electronic patient record system, reads the contact records it returns
 * and normalises them into a string-only "Contact" table added to a caller-supplied DataSet.
 * GetContactData starts from a neutral WHERE clause using the placeholder tokens DateField,
 * FromDate, ToDate, PatientID, CareProviderID and ContactID. Each system's branch rewrites those
 * tokens into its own column names and date literal syntax, then runs its query over the OleDb
 * connection. Every row is then reshaped into the common Date, PatientID, CareProviderID,
 * Signature, ContactType and ContactID columns. GetSingleContactInformation and
 * LoadPatientContactsToDictionary call GetContactData and condense its table into a delimited
 * string or into a keyed dictionary.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;

using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class Contact
    {
        /// <summary>
        /// Function for extracting data from EPR database - Contact tables. Criteria refers to records only (which records should be extracted).
        /// </summary>
        /// <param name="EPRsystem">EPR system to connect with (Winmed 2, System X, Vision, Winmed 3, Infodoc or Opus)</param>
        /// <param name="PatientID">Criteria for which Patients data to load (SQL condition on PatientID)</param>
        /// <param name="CareProviderID">Criteria for which Employees data to load (SQL condition on CareProviderID)</param>
        /// <param name="FromDate">Retrieve only contact from that date</param>
        /// <param name="ToDate">Retrieve only contact until that date</param>
        /// <param name="Argument">Specific SQL statement criteria on ContactID. Applied only for Winmed 3, Infodoc and Vision.</param>
        /// <param name="connOleDb">If EPR system requires OleDB connection, this is the connection variable</param>
        /// <param name="connOdbc">If EPR system requires Odbc connection, this is the connection variable</param>
        /// <param name="EPRtables">Dataset which should be filled with data</param>
        /// <returns>Filled dataset with data</returns>
        public static DataSet GetContactData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // The tokens here are placeholders, not real columns; each branch below replaces
                // them by plain substring replacement. That replacement also reaches the caller's
                // PatientID, CareProviderID and Argument conditions, so callers write those
                // conditions with the neutral names and any matching text inside them, literals
                // included, is rewritten too.
                string where = string.Format("WHERE (DateField>=FromDate AND DateField<=ToDate)");
                // An empty string means no patient restriction; otherwise the text is inserted
                // verbatim as an SQL condition and wrapped in parentheses so its own ORs cannot
                // escape the date range.
                if (PatientID != "") where += string.Format(" AND ({0})", PatientID);
                if (CareProviderID != "") where += string.Format(" AND ({0})", CareProviderID);
                // The Argument is appended only when it mentions ContactID and the chosen system
                // maps that token to a column; for the other systems it is silently ignored.
                if (Argument.IndexOf("ContactID") >= 0 && FiltersOnContactID(EPRsystem)) where += string.Format(" AND ({0})", Argument);

                #region "Create columns in dataset"
                DataTable dt = new DataTable();
                // The table is created inside the caller's DataSet under the name "Contact", so
                // passing a DataSet that already holds a table of that name makes Tables.Add
                // throw. All columns are strings, and dates are stored as text.
                dt = EPRtables.Tables.Add("Contact");
                DataColumnCollection columns = dt.Columns;
                columns.AddRange(new DataColumn[] {
                    new DataColumn("Date",typeof(string)),
                    new DataColumn("PatientID",typeof(string)),
                    new DataColumn("CareProviderID",typeof(string)),
                    new DataColumn("Signature",typeof(string)),
                    new DataColumn("ContactType",typeof(string)),
                    new DataColumn("ContactID",typeof(string))
                });
                #endregion

                string sql = "";
                DataTable dtEPR = new DataTable();
                // The signature lookup table is filled only in the Vision branch; every other
                // system passes it empty to OperatorIDtoInit.
                DataTable dtSigns = new DataTable();

                #region "Retrieve data from EPR databases"
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Each branch opens the connection only if it is closed and never closes it,
                    // so the caller keeps ownership of the connection. The ODBC connection is not
                    // used by any branch.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    where = where.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    where = where.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    where = where.Replace("ContactID", "IDSYS.JouNotat.JouNotatId");

                    // The minEvent subquery keeps, for each journal note, the lowest SYSEVENT id
                    // of event type 64, so each note joins to exactly one event, session and user
                    // whose Signature serves as both care provider and signature. The contact type
                    // comes through a left outer join, and ISNULL turns a missing name into an
                    // empty string so notes without a type are still returned.
                    sql = "SELECT IDSYS.JouKart.RegKontaktID AS PatientID, IDSYS.JouHend.HendDatetm AS xDate, \r\n" +
                                "SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 1, 2) AS xHour, \r\n" +
                                "SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 4, 2) AS xMinute, \r\n" +
                                "IDSYS.JouNotat.JouNotatId AS ContactID,\r\n" +
                                "IDSYS.SYSUSER.Signature, IDSYS.SYSUSER.Signature as CareProviderID, ISNULL(ContactType.Name, '') AS ContactType FROM IDSYS.JouNotat INNER JOIN \r\n" +
                                "IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN\r\n" +
                                "IDSYS.JouKart ON IDSYS.JouKart.Jourid = IDSYS.JouNotat.Jou_Id INNER JOIN\r\n" +
                                "IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN \r\n" +
                                "IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN \r\n" +
                                "( \r\n" +
                                    "SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN \r\n" +
                                    "IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN\r\n" +
                                    "IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN\r\n" +
                                    "IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID " +
                                    "WHERE SysEventType = 64 \r\n" +
                                    "GROUP BY IDSYS.JouNotat.JouNotatId \r\n" +
                                ") AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN \r\n" +
                                "IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID INNER JOIN \r\n" +
                                "IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN \r\n" +
                                "( \r\n" +
                                    "SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN \r\n" +
                                    "IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN \r\n" +
                                    "IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id \r\n" +
                                ") AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + where + " AND (IDSYS.SYSEVENT.SysEventType = 64) ORDER BY IDSYS.JouKart.RegKontaktID, IDSYS.JouNotat.JouNotatId";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    where = where.Replace("DateField", "CODEDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    where = where.Replace("PatientID", "ID").Replace("CareProviderID", "DOCINIT");

                    // KL is selected twice so that the row loop sees it as xHour; when it holds
                    // more than two characters, the loop uses it on its own and ignores xMinute.
                    // The end date has no time part here, unlike the branches that append
                    // 23:59:59. ContactID is always empty for this system.
                    sql = "SELECT ID AS PatientID, CODEDATE AS xDate,   \r\n                            KL as xHour, \r\n                            KL as xMinute, \r\n                            CODETYPE || KONTAKODE || '_' || KONTATEXT AS ContactType, \r\n                            USERINIT AS CareProviderID, DOCINIT AS Signature, '' as ContactID \r\n                            FROM KKODELST JOIN KKODEREG ON KKODEREG.CODENO=KKODELST.CODENO " + where + " ORDER BY ID, CODEDATE";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    sql = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    // User ids and initials are loaded first so that the row loop can turn
                    // Vision's numeric writer and owner ids into initials.
                    dtSigns = OleDBRelated.GetOleDbData(sql, connOleDb);

                    where = where.Replace("DateField", "C.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    where = where.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "C.Owner_ID");
                    where = where.Replace("ContactID", "C.Contact_ID");

                    // The tables are joined by listing them in FROM and matching them in WHERE.
                    // This works because the built clause always begins with WHERE, so the join
                    // condition can follow as " AND ...". This query has no ORDER BY, so row order
                    // is whatever the database returns.
                    sql = "select C.Contact_ID as ContactID, C.Pat_ID as PatientID, C.WRITER_ID as CareProviderID, C.Owner_ID as Signature, \r\n                                C.Cont_TS as xDate, \r\n                                to_char(C.CONT_TS, 'HH24') AS xHour, \r\n                                to_char(C.CONT_TS, 'MI') AS xMinute, \r\n                                CT.ContType_Name as ContactType FROM CONTACT C, ContactType CT " + where + " AND CT.ContType_ID = C.ContType_ID";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);                  
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    where = where.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    where = where.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");

                    sql = "SELECT PASIENTID AS PatientID, DATO AS xDate, KLOKKE, \r\n                            SUBSTR(KLOKKE, 1, 2) AS xHour, \r\n                            SUBSTR(KLOKKE, 4, 2) AS xMinute, \r\n                            SIGNATUR AS CareProviderID, SIGNATUR AS Signature, TYPE as ContactType, '' as ContactID \r\n                    FROM Tbl00008 " + where + " ORDER BY PASIENTID, DATO";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    where = where.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    where = where.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    where = where.Replace("ContactID", "contactID");

                    sql = "SELECT patientId AS PatientID, [Date] AS xDate,  \r\n" +
                                "SUBSTRING(CONVERT(VARCHAR(5),[Date],114), 1, 2) AS xHour, \r\n" +
                                "SUBSTRING(CONVERT(VARCHAR(5),[Date],114), 4, 2) AS xMinute, \r\n" +
                            "userSign AS CareProviderID, signature AS Signature, TYPE as ContactType, contactID as ContactID \r\n" +
                    "FROM Contacts " + where + " ORDER BY patientId, [Date]";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    where = where.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    where = where.Replace("PatientID", "PID").Replace("CareProviderID", "a.ActorID");

                    // This system supplies no contact type or id, so every row gets the fixed type
                    // 'kons' and an empty ContactID.
                    sql = @"SELECT PID as PatientID, Dato as xDate, 
                             SUBSTRING(CONVERT(VARCHAR(5),[Dato],114), 1, 2) AS xHour, 
                             SUBSTRING(CONVERT(VARCHAR(5),[Dato],114), 4, 2) AS xMinute, 
                             a.ActorID as CareProviderID, 
                             a.ActorID as Signature, 
                             'kons' as ContactType,
                             '' as ContactID  
                             FROM dbo.Journal j INNER JOIN dbo.EmployeeActor a ON j.BID = a.EmployeeLicenseID "
                            + where + " ORDER BY PID, Dato";

                    dtEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                #endregion

                #region "Save the filtered information to data table, apply special cases/exemptions and save to dataset"
                // If EPRsystem matched none of the branches, dtEPR is still the empty table
                // created above, and the Contact table is returned with columns but no rows.
                foreach (DataRow rowEPR in dtEPR.Rows)
                {
                    DataRow rowDataset = dt.NewRow();

                    // A null source PatientID leaves the column DBNull, which is why both callers
                    // below test for DBNull before using it.
                    if (!rowEPR["PatientID"].Equals(System.DBNull.Value)) rowDataset["PatientID"] = rowEPR["PatientID"].ToString().Trim();

                    #region "Populate Date field - date including hour and minutes"
                    // The cast assumes every query returns a non-null date value in xDate; a null
                    // or non-date value throws here and the exception propagates.
                    DateTime d = (DateTime)rowEPR["xDate"];
                    // A longer xHour value is treated as an already formatted time. For example,
                    // xHour "14:30" gives "<yyyyMMdd> 14:30:00", while xHour "09" with xMinute
                    // "05" takes the else branch and gives "<yyyyMMdd> 09:05:00".
                    if (rowEPR["xHour"].ToString().Trim().Length > 2)	//if it is not just date, but hour and minutes also
                    {
                        rowDataset["Date"] = d.ToString("yyyyMMdd ") + rowEPR["xHour"].ToString().Trim() + ":00";
                    }
                    else
                    {
                        rowDataset["Date"] = d.ToString("yyyyMMdd ") + rowEPR["xHour"].ToString().Trim() + ":" + rowEPR["xMinute"].ToString().Trim() + ":00";
                    }
                    #endregion

                    #region "Care provider and Sign info, based on EPR system"
                    // A DBNull value becomes an empty string through ToString before the
                    // conversion. dtSigns is the Vision user table, or an empty table for the
                    // other systems.
                    rowDataset["CareProviderID"] = StringManipulation.OperatorIDtoInit(rowEPR["CareProviderID"].ToString().Trim(), dtSigns);
                    rowDataset["Signature"] = StringManipulation.OperatorIDtoInit(rowEPR["Signature"].ToString().Trim(), dtSigns);
                    #endregion

                    #region "Contact type information, based on EPR system"
                    string contType = "";
                    if (!rowEPR["ContactType"].Equals(System.DBNull.Value)) contType = rowEPR["ContactType"].ToString().Trim();
                    if (EPRsystem == EPRtypes.Winmed2)
                    {
                        // Only Winmed2 stores contact types as numeric codes, and those codes are
                        // mapped here to text labels. A code not listed, including an empty one,
                        // is kept unchanged.
                        switch (contType)
                        {
                            case "2": contType = "Telefon"; break;
                            case "3": contType = "Enkel pasientkontakt"; break;
                            case "4": contType = "Konsultasjon"; break;
                            case "5": contType = "Konsultasjon ø.hjelp"; break;
                            case "6": contType = "Konsultasjon kontroll"; break;
                            case "7": contType = "Sykebesøk"; break;
                            case "8": contType = "Sykebesøk ø.hjelp"; break;
                            case "10": contType = "Tlf komm. helse mm."; break;
                            case "11": contType = "Enkel paskont. m/res"; break;
                        }
                    }
                    rowDataset["ContactType"] = contType;
                    // Systems without contact ids selected '' in their query, so this column is an
                    // empty string rather than DBNull for them.
                    rowDataset["ContactID"] = rowEPR["ContactID"].ToString().Trim();
                    #endregion

                    dt.Rows.Add(rowDataset);
                }
                #endregion

                return EPRtables;
            }
            catch
            {
                // The bare throw rethrows the original exception with its stack trace intact;
                // nothing is caught or logged here.
                throw;
            }
        }

        // The record systems whose contact query applies a ContactID criterion given as Argument.
        private static bool FiltersOnContactID(EPRtypes EPRsystem)
        {
            // These are also exactly the three branches whose WHERE rewriting maps the ContactID
            // token to a real column.
            return EPRsystem == EPRtypes.WinMed3 || EPRsystem == EPRtypes.Infodoc || EPRsystem == EPRtypes.Vision;
        }

        /// <summary>
        /// Returns "PatientID#Signature#CareProviderID" for the first returned contact with a
        /// non-null PatientID, for example "P1#AB#CD". It returns an empty string for systems that
        /// cannot filter on ContactID, or when no contact matches.
        /// </summary>
        public static string GetSingleContactInformation(EPRtypes EPRsystem, string ContactID, OleDbConnection connOleDb)
        {
            // PatientID # SIGN # CAREPROV VIA CONTACT ID
            DataSet dsEPR = new DataSet();
            // The date bounds, from 1900 through today, are wide enough that the date range barely
            // restricts a lookup by ContactID. Contacts dated after today are still excluded.
            DateTime dtFrom = new DateTime(1900, 1, 1);
            DateTime dtTo = System.DateTime.Today;
            DataSet dsTemp = new DataSet();

            if (!FiltersOnContactID(EPRsystem)) return "";
            // Single quotes are doubled so that the id stays a valid SQL string literal, so an id
            // O'B becomes ContactID='O''B'. The text contains "ContactID", so GetContactData
            // appends it as a condition. The ODBC connection is passed as null because no branch
            // uses it. Tables[0] is the Contact table, because dsTemp starts empty.
            DataSet ds = GetContactData(EPRsystem, "", "", dtFrom, dtTo, "ContactID='" + (ContactID ?? "").Replace("'", "''") + "'", connOleDb, null, dsTemp);
            string retString = "";

            foreach (DataRow rowPat in ds.Tables[0].Rows)
            {
                if (!rowPat["PatientID"].Equals(System.DBNull.Value))
                {
                    retString = rowPat["PatientID"].ToString().Trim() + "#";
                    if (!rowPat["Signature"].Equals(System.DBNull.Value))
                    {
                        retString += rowPat["Signature"].ToString().Trim();
                    }
                    retString += "#";
                    if (!rowPat["CareProviderID"].Equals(System.DBNull.Value))
                    {
                        retString += rowPat["CareProviderID"].ToString().Trim();
                    }
                    return retString;
                }
            }
            return "";
        }

        /// <summary>
        /// Maps "PatientID#yyyyMMdd#Signature" to a contact type, collapsing all contacts a patient
        /// had with one signer on one day into a single entry. Rows without a PatientID are
        /// skipped.
        /// </summary>
        public static System.Collections.Generic.Dictionary<string, string> LoadPatientContactsToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            System.Collections.Generic.Dictionary<string, string> contactTypeByKey = new System.Collections.Generic.Dictionary<string, string>();
            DataSet dsEPR = new DataSet();
            // Null patient and care provider criteria become empty strings, which GetContactData
            // treats as no restriction.
            dsEPR = Contact.GetContactData(EPRsystem, PatientID ?? "", CareProviderID ?? "", FromDate, ToDate, Argument,
                                connOleDb, connOdbc, dsEPR);

            string key = "";
            foreach (DataRow rowPat in dsEPR.Tables[0].Rows)
            {
                if (!rowPat["PatientID"].Equals(System.DBNull.Value))
                {
                    key = rowPat["PatientID"].ToString().Trim() + "#";
                    if (!rowPat["Date"].Equals(System.DBNull.Value))
                    {
                        // The first eight characters of the formatted Date are its yyyyMMdd part,
                        // so the time is dropped. For example, PatientID "P1", Date "<yyyyMMdd>
                        // 09:05:00" and Signature "AB" produce the key "P1#<yyyyMMdd>#AB".
                        key += rowPat["Date"].ToString().Substring(0, 8);
                        string signKey = "";
                        if (!rowPat["Signature"].Equals(System.DBNull.Value))
                            signKey = rowPat["Signature"].ToString();
                        key = key + "#" + signKey;

                        string contTypeKey = "";
                        if (!rowPat["ContactType"].Equals(System.DBNull.Value))
                            contTypeKey = rowPat["ContactType"].ToString().Trim();
                        // When several contacts share a key, the first row returned keeps its
                        // contact type and later ones are ignored, so the result depends on the
                        // query's row order.
                        if (!contactTypeByKey.ContainsKey(key)) contactTypeByKey.Add(key, contTypeKey);
                    }
                }
            }

            return contactTypeByKey;
        }
    }
}

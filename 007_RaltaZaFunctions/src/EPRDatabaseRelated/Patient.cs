/*
 * Reads patient demographics from one of several EPR back ends over an OLE DB connection and turns
 * them into a string-only "Patient" table, which it adds to the caller's DataSet. GetPatientData
 * turns a caller-supplied filter expression into a WHERE clause and rewrites its placeholder
 * column names for the chosen system. It then runs that system's patient query, plus a user lookup
 * query for some systems. Each row is copied across while dates are formatted, gender and listed
 * flags are mapped, care-provider IDs are translated through the user table, and adjacent repeats
 * of a patient are dropped. LoadPatientDataToDictionary runs it unfiltered on a fresh DataSet and
 * flattens the result into a lookup keyed by patient ID.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Windows.Forms;
using System.Collections.Generic;

using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Holds no state; each call works only on the connections and DataSet passed in.
    /// </summary>
    public static class Patient
    {
        //This function loads basic patient information data from all EPR systems into a datatable
        public static DataSet GetPatientData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables, bool Anonymous)
        {
            // Exceptions reach the caller unchanged, and by then the Patient table may already
            // have been added to EPRtables.
            try
            {
                // PatientID holds a filter expression rather than a bare ID, e.g. "PatientID=42",
                // and must not be null because StartsWith is called on it.
                string strWhere = "";

                // A filter starting with DOB is only applied for Infodoc, the one branch that
                // rewrites the DOB placeholder; for every other system strWhere stays empty and
                // all patients are returned.
                if (PatientID.StartsWith("DOB")) {
                    if (EPRsystem == EPRtypes.Infodoc) {
                        strWhere = "WHERE (" + PatientID + ")";
                    }
                }
                else
                {
                    // An empty or whitespace-only filter leaves strWhere empty, so the query is
                    // unfiltered.
                    if (PatientID.Trim().Length > 0) strWhere = "WHERE (" + PatientID + ")";
                }

                DataTable tablePatient = new DataTable();
                // Tables.Add gives the table the name Patient, so a second call with the same
                // DataSet throws a duplicate-name exception; the table is in EPRtables before any
                // query runs.
                tablePatient = EPRtables.Tables.Add("Patient");
                // All eleven columns are strings; the copy loop below formats or maps each source
                // value to text.
                tablePatient.Columns.AddRange(new DataColumn[] { new DataColumn("PatientID", typeof(string)),
                                                        new DataColumn("LastName", typeof(string)), new DataColumn("FirstName", typeof(string)), new DataColumn("DOB", typeof(string)),
                                                        new DataColumn("PersonalID", typeof(string)), new DataColumn("Gender", typeof(string)),
                                                        new DataColumn("Address", typeof(string)), new DataColumn("PostalCode", typeof(string)),
                                                        new DataColumn("CareProviderID", typeof(string)), new DataColumn("Listed", typeof(string)), new DataColumn("Status", typeof(string))});

                string strSQL = "";
                DataTable tableExtract = new DataTable();
                // tableOperators stays empty for Winmed2, WinMed3 and Opus, which run no user
                // query, yet it is still passed to OperatorIDtoInit for them.
                DataTable tableOperators = new DataTable();
                Dictionary<string, string> dicReceivers = new Dictionary<string, string>();

                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Each branch opens the shared OLE DB connection only if it is closed and does
                    // not close it afterwards, so its lifetime belongs to the caller.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Placeholders are replaced as plain text, e.g. "WHERE (PatientID=42)" becomes
                    // "WHERE (IDSYS.REGKONTAKT.RegKontaktID=42)", and DOB becomes the FodtDato
                    // column.
                    strWhere = strWhere.Replace("PatientID", "IDSYS.REGKONTAKT.RegKontaktID").Replace("DOB", "IDSYS.REGKONTAKT.FodtDato");

                    strSQL = "Select SysUserID as USERID, SIGNATURE AS INITIALS FROM IDSYS.SysUser";
                    
                    // ID-to-signature table used in the copy loop to translate CareProviderID
                    // values.
                    tableOperators = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    // The batch first rebuilds #Users, dropping any earlier copy so repeat runs on
                    // one connection do not fail. For each signature it keeps one SysUserID, the
                    // one ranked first by session count in the last 365 days, then the last 1000
                    // days, then all sessions. Users with no sessions drop out through the inner
                    // join. Patients are then joined to JOUKART and JOUKARTA and left-joined to
                    // #Users on the PAL signature, so CareProviderID is that chosen user's ID or
                    // null.
                    strSQL = "IF OBJECT_ID('tempdb..#Users') IS NOT NULL DROP TABLE #Users\r\n" +
                        "SELECT SysUserID, [signature] INTO #Users FROM (\r\n" +
                        "                         SELECT SysUserId, [signature], ROW_NUMBER() OVER(PARTITION BY [signature] ORDER BY DataLastYear DESC, DataLast1000Days DESC, AllData DESC) n FROM IDSYS.SysUser INNER JOIN\r\n" +
                        "                         (SELECT[User_Id],\r\n" +
                        "                             SUM(CASE WHEN IDSYS.SYSSESSION.SessionStart > GETDATE()-365 THEN 1 ELSE 0 END) DataLastYear,\r\n" +
                        "                             SUM(CASE WHEN IDSYS.SYSSESSION.SessionStart > GETDATE()-1000 THEN 1 ELSE 0 END) DataLast1000Days,\r\n" +
                        "                             COUNT(*) AllData\r\n" +
                        "                             FROM IDSYS.SYSSESSION\r\n" +
                        "                             GROUP BY[User_Id]\r\n" +
                        "                         ) Sess ON Sess.[User_Id] = SysUser.SysUserID\r\n" +
                        "                     ) LatestUser\r\n" +
                        "                     WHERE LatestUser.n = 1\r\n\r\n" +
                        "                    SELECT IDSYS.REGKONTAKT.RegKontaktID as PatientID, IDSYS.REGKONTAKT.EtterNavn as LastName, IDSYS.REGKONTAKT.ForNavn as FirstName, IDSYS.REGKONTAKT.FodtDato as DOB, IDSYS.REGKONTAKT.PersonNummer as PersonalID,\r\n" +
                        "                    '' as Address, '' as PostalCode, IDSYS.REGKONTAKT.Deleted, IDSYS.REGKONTAKT.Kjonn as Gender, SameSign.SysUserId AS CareProviderID, '' as Listed, '' as Status\r\n" +
                        "                    FROM IDSYS.REGKONTAKT INNER JOIN\r\n" +
                        "                    IDSYS.JOUKART ON IDSYS.REGKONTAKT.RegKontaktID = IDSYS.JOUKART.RegKontaktID INNER JOIN\r\n" +
                        "                    IDSYS.JOUKARTA ON IDSYS.JOUKARTA.JouKartID= IDSYS.JOUKART.JouKartID LEFT OUTER JOIN\r\n" +
                                            "                    #Users SameSign ON SameSign.Signature = IDSYS.JOUKARTA.PAL " + strWhere + " ORDER BY IDSYS.REGKONTAKT.RegKontaktID";

                    // A patient with several matching JOUKARTA rows comes back several times; the
                    // ORDER BY keeps those rows together for the duplicate check at the end of the
                    // loop.
                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    strSQL = "Select USERID, INIT AS INITIALS FROM BRUKERE";
                    tableOperators = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    strWhere = strWhere.Replace("PatientID", "ID");

                    // Listed is returned empty here; the loop derives it from whether a care
                    // provider was found.
                    strSQL = "SELECT ID AS PatientID, ENAVN as LastName, FNAVN as FirstName, FDATO AS DOB, PERSNR as PersonalID, KJOENN as Gender, \r\n" +
                                                "                                ADR as Address, POSTALCODE as PostalCode, DOC_ID AS CareProviderID, '' as Listed, STATUS as Status \r\n" +
                                                "                                FROM KARTOTEK " + strWhere + " ORDER BY ID";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    strSQL = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    tableOperators = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    strWhere = strWhere.Replace("PatientID", "A.Pat_ID");

                    // Listed comes from a left join on PAT_MARK rows with MARK_ID 7, so those
                    // patients get 'true' and the rest get null, which the loop turns into
                    // "False".
                    strSQL = "SELECT A.Pat_ID as PatientID, Pat_LastName as LastName, Pat_FirstName as FirstName, Pat_DOB as DOB, Pat_Personal_No as PersonalID, \r\n" +
                                                    "                                    Pat_Sex as Gender, '' as Address, '' as PostalCode, User_ID as CareProviderID, B.Listed as Listed, Pat_Active as Status \r\n" +
                                                    "                                    FROM PATIENT A LEFT OUTER JOIN (SELECT Pat_ID, MARK_ID, 'true' as Listed FROM PAT_MARK WHERE MARK_ID=7)B ON A.PAT_ID = B.PAT_ID " + strWhere + " ORDER BY A.Pat_ID";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    strWhere = strWhere.Replace("PatientID", "ID");
                    
                    strSQL = "SELECT ID AS PatientID, ETTERNAVN as LastName, FORNAVN as FirstName, FDATO AS DOB, PERSNR as PersonalID, KJØNN as Gender, \r\n" +
                                                "                                ADRESSE as Address, POSTNR as PostalCode, FASTLEGE AS CareProviderID, ERRTVFAST as Listed, STATUS as Status\r\n" + 
                                                "                                FROM Tbl00015 " + strWhere + " ORDER BY ID";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    
                    strWhere = strWhere.Replace("PatientID", "patientID");
                    
                    strSQL = "SELECT patientid AS PatientID, Lastname as LastName, Firstname as FirstName, birthDate AS DOB, personalId as PersonalID, gender as Gender, \r\n" +
                                                "                                '' as Address, postalNo as PostalCode, listedDoc AS CareProviderID, listedPatient as Listed, STATUS as Status\r\n" + 
                                                "                                FROM Patients " + strWhere + " ORDER BY patientId";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    
                    strWhere = strWhere.Replace("PatientID", "ActorID");

                    // The query already filters on ActorType=1, so the built clause is appended
                    // with WHERE turned into AND, e.g. "AND (ActorID=42)"; an empty filter appends
                    // nothing. CareProviderID is always empty here and Listed is always 0.
                    strSQL = "SELECT ActorID AS PatientID, LastName, FirstName, BirthDate AS DOB, PersonalNo as PersonalID, SEX as Gender, \r\n" +
                                                "                                Address1 as Address, PostalCode, '' AS CareProviderID, 0 as Listed, Active as Status\r\n" +
                                                "                                FROM MainActor INNER JOIN Address on MainActor.ActorID=Address.Actor_ID WHERE ActorType=1 " + strWhere.Replace("WHERE", "AND") +
                                                " ORDER BY ActorID";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                

                //Loop through patients
                string strPatientID = "";
                // Any other EPRsystem value leaves tableExtract empty, so the Patient table comes
                // back with columns and no rows; source rows with a null PatientID are skipped
                // entirely.
                foreach (DataRow row in tableExtract.Rows)
                {
                    DataRow rowPatient = tablePatient.NewRow();

                    if (!row["PatientID"].Equals(DBNull.Value))
                    {
                        string strPatID = row["PatientID"].ToString().Trim();
                        rowPatient["PatientID"] = strPatID;

                        // Anonymous mode leaves names, birth date and personal ID as DBNull, while
                        // gender, address, postal code, provider, listed and status are still
                        // copied.
                        if (!Anonymous)
                        {
                            if (!row["LastName"].Equals(DBNull.Value)) rowPatient["LastName"] = row["LastName"].ToString().Trim();
                            if (!row["FirstName"].Equals(DBNull.Value)) rowPatient["FirstName"] = row["FirstName"].ToString().Trim();
                            if (!row["DOB"].Equals(DBNull.Value))
                            {
                                // The cast requires a date-typed source column; any other type
                                // throws InvalidCastException and aborts the whole load. A birth
                                // date of 5 March 1980 becomes "19800305".
                                DateTime strDOB = (DateTime)row["DOB"];
                                rowPatient["DOB"] = strDOB.ToString("yyyyMMdd");
                            }
                            if (!row["PersonalID"].Equals(DBNull.Value)) rowPatient["PersonalID"] = row["PersonalID"].ToString().Trim();
                        }

                        if (!row["Gender"].Equals(DBNull.Value))
                        {
                            // This system codes gender as 1 and 0, which are mapped to M and F
                            // after uppercasing and trimming.
                            if (EPRsystem == EPRtypes.Opus)
                            {
                                if (!row["Gender"].Equals(DBNull.Value))
                                {
                                    rowPatient["Gender"] = row["Gender"].ToString().ToUpper().Trim().Replace("1", "M").Replace("0", "F");
                                }
                                else
                                {
                                    rowPatient["Gender"] = "";
                                }
                            }
                            else
                            {
                                // Here 1 becomes M, and 2 or K becomes F, e.g. " k" → "K" → "F";
                                // values already M or F pass through unchanged.
                                rowPatient["Gender"] = row["Gender"].ToString().ToUpper().Trim().Replace("1", "M").Replace("2", "F").Replace("K", "F");
                            }
                        }
                        if (!row["Address"].Equals(DBNull.Value)) rowPatient["Address"] = row["Address"].ToString().Trim();
                        if (!row["PostalCode"].Equals(DBNull.Value)) rowPatient["PostalCode"] = row["PostalCode"].ToString().Trim();
                        // The trimmed source ID and the user table are handed to
                        // StringManipulation.OperatorIDtoInit, and its result is what gets stored.
                        if (!row["CareProviderID"].Equals(DBNull.Value)) rowPatient["CareProviderID"] = StringManipulation.OperatorIDtoInit(row["CareProviderID"].ToString().Trim(), tableOperators);

                        // These two systems return an empty Listed value, so a patient counts as
                        // listed exactly when a non-empty care provider was stored above; no
                        // provider, or an empty one, gives "False".
                        if (EPRsystem == EPRtypes.Infodoc | EPRsystem == EPRtypes.SystemX)
                        {
                            if ((rowPatient["CareProviderID"] != System.DBNull.Value))
                            {
                                if (rowPatient["CareProviderID"].ToString().Trim() != "")
                                {
                                    rowPatient["Listed"] = "True";
                                }
                                else
                                {
                                    rowPatient["Listed"] = "False";
                                }
                            }
                            else rowPatient["Listed"] = "False";
                        }
                        else
                        {
                            if (!row["Listed"].Equals(DBNull.Value))
                            {
                                // The value is lowercased and 1/0 are rewritten to true/false, so
                                // "1", "True" and "true" all give "True"; any other value gives
                                // "False".
                                if (row["Listed"].ToString().ToLower().Replace("1", "true").Replace("0", "false") == "true")
                                {
                                    rowPatient["Listed"] = "True";
                                }
                                else
                                {
                                    rowPatient["Listed"] = "False";
                                }
                            }
                            else rowPatient["Listed"] = "False";
                        }

                        if (!row["Status"].Equals(DBNull.Value)) rowPatient["Status"] = row["Status"].ToString().Trim();
                        
                        //Add to datatable if not duplicate 
                        if (strPatID != strPatientID) tablePatient.Rows.Add(rowPatient);

                        // This is updated even when the row was skipped, so the comparison is
                        // always with the immediately preceding source row.
                        strPatientID = strPatID;
                    }
                }

                // The same DataSet instance that was passed in is returned, now holding the
                // Patient table.
                return EPRtables;
            }
            catch (Exception)
            {
                throw;
            }
        }

        //This function loads the PatientID, Birthdate, PersonalID, Gender and Postal code data from all EPR systems into a Dictionary(<string, string>) datatable
        public static Dictionary<string, string> LoadPatientDataToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            // Maps each patient ID to "DOB#PersonalID#Gender#PostalCode".
            Dictionary<string, string> dictionaryPatientID = new Dictionary<string, string>();

            DataSet dsPatientData = new DataSet();
            // A fresh DataSet with an empty filter loads every patient without anonymising, and
            // makes the Patient table Tables[0].
            dsPatientData = GetPatientData(EPRsystem, "", "", DateTime.Today, DateTime.Today, connOleDb, connOdbc, dsPatientData, false);

            Dictionary<string, string> dicReceivers = new Dictionary<string, string>();
            string strReceiver = "";

            foreach (DataRow row in dsPatientData.Tables[0].Rows)
            {
                if (!row["PatientID"].Equals(DBNull.Value))
                {
                    string strPatientIdentification = row["PatientID"].ToString().Trim();
                    // Patients without a birth date are left out of the dictionary.
                    if (!row["DOB"].Equals(DBNull.Value))
                    {
                        string strDOB = row["DOB"].ToString();
                        string strPersonalID = row["PersonalID"].ToString();
                        string strGender = row["Gender"].ToString();
                        string strPostalCode = row["PostalCode"].ToString();
                        // Null fields become empty segments because DBNull converts to an empty
                        // string, e.g. "19800305##F#" when the personal ID and postal code are
                        // null.
                        strReceiver = strDOB + "#" + strPersonalID + "#" + strGender + "#" + strPostalCode;
                        // The first entry for an ID wins, and later ones are ignored instead of
                        // throwing.
                        if (!dictionaryPatientID.ContainsKey(strPatientIdentification)) dictionaryPatientID.Add(strPatientIdentification, strReceiver);
                    }
                }
            }
            return dictionaryPatientID;
        }
    }
}

/*
 * Reads patient records from one of several electronic patient record database layouts over an
 * OleDb connection and normalises them into one "Patient" table with a fixed set of string
 * columns. GetPatientData picks a per-system SQL query and rewrites the caller's filter fragment
 * to that system's column names. It runs the query through OleDBRelated.GetOleDbData, then copies
 * each source row into the caller's DataSet, formatting dates, gender codes and the listed flag on
 * the way. LoadPatientDataToDictionary calls GetPatientData with no filter and turns the resulting
 * table into a lookup from patient ID to a composite key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data.OleDb;
using System.Data;
using System.Data.Odbc;
using System.Windows.Forms;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// This class collects all functions used to access the EPR-database
    /// in order to extract patient related information.
    /// How information is retrieved depends on EPR-system and database type,
    /// therefore the class is static (actually singleton).
    /// </summary>
    static public class Patient
    {
        /// <summary>
        /// Function returning all searched, available patient data from the EPR-system in the 
        /// EPR-database.  The EPR-data is accessible by the two
        /// connectors: OleDbConnector and OdbcConnector.
        /// </summary>
        /// <param name="PatientID">A string giving a search argument in a database SQL compatible format.
        /// Use alias like 'DOB' for date of birth, etc.. May be presented as a single value.</param>
        /// <param name="connOleDb">As OleDbConnection.</param>
        /// <param name="connOdbc">As OdbcConnection.</param>
        /// <returns>A dataset with all available patient data</returns>
        static public DataSet GetPatientData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, 
            DateTime ToDate, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables, bool Anonymous)
        {
            // Holds the caller's filter as a SQL fragment wrapped in "WHERE (...)". If it stays
            // empty, the query returns every patient. Each branch below renames the generic
            // aliases inside it to its own column names.
            string conditionClause;
            DataTable tableLocal;

            // Local variables
            string sql;
            DataTable dtCPtemp, dtSource;
            Dictionary<string, string> dictBestEst;

            // Table variables
            DataRow srcRow;
            // Trimmed ID of the current source row, compared with previousPatientID to drop
            // repeated rows.
            string patientID;
            DateTime dob;

            // Any failure, from opening the connection to a failed cast, is rethrown unchanged to
            // the caller with its original stack trace.
            try
            {
                conditionClause = "";
                // A filter starting with "DOB" is applied only for Infodoc, the one branch that
                // maps the DOB alias to a column; for the other systems the clause stays empty and
                // all patients are returned. Example: "DOB > '2000-01-01'" gives "WHERE (DOB >
                // '2000-01-01')" for Infodoc and "" otherwise.
                if (PatientID.StartsWith("DOB"))
                {
                    if (EPRsystem == EPRtypes.Infodoc)
                        conditionClause = "WHERE (" + PatientID + ")";
                }
                else
                {
                    // A blank or whitespace-only filter leaves the clause empty. PatientID must
                    // not be null, because StartsWith and Trim are called on it.
                    if (PatientID.Trim().Length > 0)
                        conditionClause = "WHERE (" + PatientID + ")";
                }

                // Make sure that table schema for patient table is complete
                tableLocal = new DataTable();
                // Adds the table to the caller's DataSet, so that DataSet must not already hold a
                // table named "Patient", or Add throws DuplicateNameException. The method returns
                // the same DataSet instance the caller passed in.
                tableLocal = EPRtables.Tables.Add("Patient");
                tableLocal.Columns.AddRange(new[]
                {
                    new DataColumn("PatientID", typeof (string)),
                    new DataColumn("LastName", typeof (string)),
                    new DataColumn("FirstName", typeof (string)),
                    new DataColumn("DOB", typeof (string)),
                    new DataColumn("PersonalID", typeof (string)),
                    new DataColumn("Gender", typeof (string)),
                    new DataColumn("Address", typeof (string)),
                    new DataColumn("PostalCode", typeof (string)),
                    new DataColumn("CareProviderID", typeof (string)),
                    new DataColumn("Listed", typeof (string)),
                    new DataColumn("Status", typeof (string))
                });

                // Initialize variables
                sql = "";
                // If EPRsystem matches none of the branches below, dtSource stays this empty
                // table. The copy loop then never runs and the caller gets an empty Patient table.
                dtSource = new DataTable();
                // Lookup table handed to OperatorIDtoInit when mapping care provider IDs. Only the
                // SystemX and Vision branches fill it; the others pass it empty.
                dtCPtemp = new DataTable();
                dictBestEst = new Dictionary<string, string>();

                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Each branch opens the shared OleDb connection only when it is closed and
                    // leaves it open afterwards, so closing it is up to the caller.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // String Replace rewrites every occurrence of the alias, so "PatientID = '42'"
                    // becomes "IDSYS.REGKONTAKT.RegKontaktID = '42'".
                    conditionClause = conditionClause.Replace("PatientID", "IDSYS.REGKONTAKT.RegKontaktID").Replace("DOB", "IDSYS.REGKONTAKT.FodtDato");
                    // The query already has a WHERE on the record type, so the clause's leading
                    // WHERE is turned into AND before it is appended. A patient linked to several
                    // care records can appear on several joined rows. ORDER BY on the ID keeps
                    // those rows next to each other for the duplicate check in the copy loop.
                    sql = @"SELECT IDSYS.REGKONTAKT.RegKontaktID as PatientID, IDSYS.REGKONTAKT.EtterNavn as LastName, IDsys.RegKontakt.ForNavn + ' ' + IDsys.RegKontakt.MellomNavn as FirstName, 
                   IDSYS.REGKONTAKT.FodtDato as DOB, IDSYS.REGKONTAKT.PersonNummer as PersonalID, ADR.Adresse as Address,  
                   ADR.Post as PostalCode, IDSYS.REGKONTAKT.Kjonn as Gender, IDSYS.JOUKARTA.PAL as CareProviderID, IDSYS.JOUKART.Lege, '' as Listed, '' as Status
                   FROM IDSYS.REGKONTAKT INNER JOIN
                   IDSYS.INFTYPE ON IDSYS.REGKONTAKT.InfTypeID = IDSYS.INFTYPE.InfTypeID Left Outer Join
                   (SELECT MAX(RegKontaktID) as RegKontaktID, MAX(Adresse) as Adresse, MAX(Post)as Post, MAX(EndretDato) as EndretDato FROM IDSYS.REGKONTAKTADR group by RegKontaktID) as ADR
                   ON IDSYS.REGKONTAKT.RegKontaktID = ADR.RegKontaktID Left outer join
                   IDSYS.JOUKART ON IDSYS.REGKONTAKT.RegKontaktID = IDSYS.JOUKART.RegKontaktID LEFT OUTER JOIN
                   IDSYS.JOUKARTA ON IDSYS.JOUKARTA.JouKartID=IDSYS.JOUKART.JouKartID LEFT OUTER JOIN
                   IDSYS.SYSUSER ON IDSYS.SYSUSER.Signature = IDSYS.JOUKARTA.PAL 
                   WHERE IDSYS.Inftype.Beskrivelse like 'Pasient' " + conditionClause.Replace("WHERE", "AND") + " ORDER BY IDSYS.REGKONTAKT.RegKontaktID";
                    // Local datatable
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    // Establish connection
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // CareProvider table
                    sql = "Select USERID, INIT AS INITIALS FROM BRUKERE";
                    // SystemX maps care provider user IDs to initials through this table, with
                    // INIT aliased to INITIALS.
                    dtCPtemp = OleDBRelated.GetOleDbData(sql, connOleDb);

                    // Only the PatientID alias is renamed here, so any other alias in the filter
                    // reaches the database unchanged. The clause is appended straight after FROM
                    // as the query's own WHERE.
                    conditionClause = conditionClause.Replace("PatientID", "ID");
                    // Local data table
                    sql = @"SELECT ID AS PatientID, ENAVN as LastName, FNAVN as FirstName, FDATO AS DOB, PERSNR as PersonalID, KJOENN as Gender, 
                                ADR as Address, POSTALCODE as PostalCode, DOC_ID AS CareProviderID, '' as Listed, STATUS as Status 
                                FROM KARTOTEK " + conditionClause
                              + " ORDER BY ID";
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    // Establish connection
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // CareProvider table
                    sql = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    // Vision loads USER_ID and USER_INITIALS as its care provider lookup for
                    // OperatorIDtoInit.
                    dtCPtemp = OleDBRelated.GetOleDbData(sql, connOleDb);

                    // Local data table
                    conditionClause = conditionClause.Replace("PatientID", "A.Pat_ID");
                    // The derived table B yields 'true' as Listed for patients that carry the
                    // given mark. The left join leaves Listed null for the rest, which the copy
                    // loop turns into "False".
                    sql = @"SELECT A.Pat_ID as PatientID, Pat_LastName as LastName, Pat_FirstName as FirstName, Pat_DOB as DOB, Pat_Personal_No as PersonalID, 
                                    Pat_Sex as Gender, '' as Address, '' as PostalCode, User_ID as CareProviderID, B.Listed as Listed, Pat_Active as Status 
                                    FROM PATIENT A LEFT OUTER JOIN (SELECT Pat_ID, MARK_ID, 'true' as Listed FROM PAT_MARK WHERE MARK_ID=7)B ON A.PAT_ID = B.PAT_ID " + conditionClause
                            + " ORDER BY A.Pat_ID";
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    // Establish connection
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Uses the same renaming and ORDER BY as SystemX. Listed comes straight from a
                    // source column and is read as "1"/"0" or "true"/"false" in the copy loop.
                    conditionClause = conditionClause.Replace("PatientID", "ID");
                    // Local data table
                    sql = @"SELECT ID AS PatientID, ETTERNAVN as LastName, FORNAVN as FirstName, FDATO AS DOB, PERSNR as PersonalID, KJØNN as Gender, 
                                ADRESSE as Address, POSTNR as PostalCode, FASTLEGE AS CareProviderID, ERRTVFAST as Listed, STATUS as Status
                                FROM Tbl00015 " + conditionClause
                            + " ORDER BY ID";
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    // Establish connection
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Listed comes from listedPatient and CareProviderID from listedDoc. No care
                    // provider table is loaded here, so dtCPtemp stays empty.
                    conditionClause = conditionClause.Replace("PatientID", "patientID");
                    // Local data table
 
                    sql = @"SELECT patientId AS PatientID, Lastname as LastName, Firstname as FirstName, birthDate AS DOB, personalId as PersonalID, gender as Gender, 
                                '' as Address, postalNo as PostalCode, listedDoc AS CareProviderID, listedPatient as Listed, STATUS as Status
                                FROM Patients " + conditionClause + " ORDER BY patientId";
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if(EPRsystem == EPRtypes.Opus)
                {
                    // Establish connection
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // ConditionClause
                    conditionClause = conditionClause.Replace("PatientID", "ActorID");
                    // Local data table
                    sql = @"SELECT ActorID AS PatientID, LastName, FirstName, BirthDate AS DOB, PersonalNo as PersonalID, SEX as Gender, 
                                Address1 as Address, PostalCode, '' AS CareProviderID, 0 as Listed, Active as Status
                                FROM MainActor INNER JOIN Address on MainActor.ActorID=Address.Actor_ID WHERE ActorType=1 " + conditionClause.Replace("WHERE", "AND") + " ORDER BY ActorID";
                    // The Opus query already filters on ActorType=1, so the clause's WHERE becomes
                    // AND. Listed is the constant 0, which the copy loop maps to "False", and
                    // CareProviderID is empty.
                    dtSource = OleDBRelated.GetOleDbData(sql, connOleDb);
                }

                // Duplicate suppression compares each row only with the one just before it. It
                // therefore relies on every query's ORDER BY on the patient ID; in unsorted input,
                // repeats that are not adjacent would all be kept.
                string previousPatientID = "";
                foreach (DataRow srcRow_Loopvariable in dtSource.Rows)
                {
                    srcRow = srcRow_Loopvariable;
                    DataRow dr = tableLocal.NewRow();
                    // A source row with a null ID is skipped entirely and does not update
                    // previousPatientID.
                    if (srcRow["PatientID"] != DBNull.Value)
                    {
                        patientID = srcRow["PatientID"].ToString().Trim();
                        dr["PatientID"] = patientID;

                        // When Anonymous is true, LastName, FirstName, DOB and PersonalID stay
                        // DBNull in the output row, while the remaining columns are still copied.
                        if (Anonymous == false)
                        {
                            if (srcRow["LastName"] != DBNull.Value)
                                dr["LastName"] = srcRow["LastName"].ToString().Trim();
                            if (srcRow["FirstName"] != DBNull.Value)
                                dr["FirstName"] = srcRow["FirstName"].ToString().Trim();
                            if (srcRow["DOB"] != DBNull.Value)
                            {
                                // The provider must return DOB as a DateTime, or this cast throws
                                // InvalidCastException, which is rethrown. The date is stored as
                                // yyyyMMdd text; for example, 15 Feb 1980 becomes "19800215".
                                dob = (DateTime)srcRow["DOB"];
                                dr["DOB"] = dob.ToString("yyyyMMdd");
                            }
                            if (srcRow["PersonalID"] != DBNull.Value)
                                dr["PersonalID"] = srcRow["PersonalID"].ToString().Trim();
                        }
                        
                        if (srcRow["Gender"] != DBNull.Value)
                        {
                            if (EPRsystem == EPRtypes.Opus)
                            {
                                if (srcRow["Gender"] != DBNull.Value)
                                {
                                    // For Opus, "1" maps to "M" and "0" to "F". Replace works on
                                    // substrings after upper-casing, so any other value passes
                                    // through upper-cased.
                                    dr["Gender"] = srcRow["Gender"].ToString().ToUpper().Trim().Replace("1", "M").Replace("0", "F");
                                }
                                else
                                {
                                    dr["Gender"] = "";
                                }
                            }
                            else
                            {
                                // For the other systems, "1" maps to "M" and "2" to "F". Letter
                                // codes are only upper-cased, so "m" becomes "M".
                                dr["Gender"] = srcRow["Gender"].ToString().ToUpper().Trim().Replace("1", "M").Replace("2", "F");
                            }
                        }
                        if (srcRow["Address"] != DBNull.Value)
                            dr["Address"] = srcRow["Address"].ToString().Trim();
                        
                        if (srcRow["PostalCode"] != DBNull.Value)
                            dr["PostalCode"] = srcRow["PostalCode"].ToString().Trim();

                        // Care provider IDs are converted to initials by OperatorIDtoInit, using
                        // dtCPtemp as filled by the SystemX or Vision branch or left empty by the
                        // others.
                        if (srcRow["CareProviderID"] != DBNull.Value)
                            dr["CareProviderID"] = RaltaZa.Functions.Utilities.StringManipulation.OperatorIDtoInit(
                                srcRow["CareProviderID"].ToString().Trim(), dtCPtemp);

                        // Infodoc and SystemX have no listed column of their own. A patient counts
                        // as listed when a non-blank care provider value was set above; a null or
                        // blank value gives "False".
                        if (EPRsystem == EPRtypes.Infodoc || EPRsystem == EPRtypes.SystemX)
                        {
                            if (dr["CareProviderID"] != DBNull.Value)
                            {
                                if (dr["CareProviderID"].ToString().Trim() != "")
                                    dr["Listed"] = "True";
                                else
                                    dr["Listed"] = "False";
                            }
                            else
                                dr["Listed"] = "False";
                        }
                        else
                        {
                            if (srcRow["Listed"] != DBNull.Value)
                            {
                                // Lower-casing and then mapping "1"/"0" lets numeric and boolean
                                // text agree. "1", "True" and "true" all become "true" and give
                                // "True"; "0", "false" or any other text gives "False".
                                if (srcRow["Listed"].ToString().ToLower().Replace("1", "true").Replace("0", "false") == "true")
                                {
                                    dr["Listed"] = "True";
                                }
                                else
                                {
                                    dr["Listed"] = "False";
                                }
                            }
                            else
                                dr["Listed"] = "False";
                        }

                        if (srcRow["Status"] != DBNull.Value)
                            dr["Status"] = srcRow["Status"].ToString().Trim();

                        // Remove duplicates (possible because of multiple connections 
                        // to same person across time)
                        if (patientID != previousPatientID)
                            tableLocal.Rows.Add(dr);
                        // Updated for every row that has an ID, including skipped duplicates, so a
                        // run of equal IDs keeps only its first row.
                        previousPatientID = patientID;

                    }
                }
                // Return Dataset
                return EPRtables;
            }
            catch (Exception) { throw; }
        }

        /// <summary>
        /// Builds a lookup from patient ID to "DOB#PersonalID#Gender#PostalCode" for the given
        /// system. GetPatientData is called with an empty filter and Anonymous false, so the whole
        /// patient table is loaded with the identifying columns filled.
        /// </summary>
        static public Dictionary<string,string> LoadPatientDataToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, string Argument,
                                                                        OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            // Local variables
            Dictionary<string, string> dictLocal = new Dictionary<string, string>();

            // Table variables
            DataSet dataSetLocal = new DataSet();
            // A fresh DataSet is passed in, so the Patient table that GetPatientData adds is its
            // first and only table; that is why Tables[0] below refers to it.
            dataSetLocal = Patient.GetPatientData(EPRsystem, "", "", DateTime.Today, DateTime.Today, 
                                     connOleDb, connOdbc, dataSetLocal, false);
            Dictionary<string, string> patientDetailsByID = new Dictionary<string, string>();
            string key = "";

            foreach (DataRow row in dataSetLocal.Tables[0].Rows)
            {
                if (row["PatientID"] != DBNull.Value)
                {
                    string pid = row["PatientID"].ToString().Trim();
                    // Patients without a birth date get no entry, because DOB is null here only
                    // when the source DOB was null.
                    if (row["DOB"] != DBNull.Value)
                    {
                        string dob = row["DOB"].ToString();
                        string pn = row["PersonalID"].ToString();
                        string gend = row["Gender"].ToString();
                        string poco = row["PostalCode"].ToString();

                        // A null PersonalID, Gender or PostalCode becomes an empty string in the
                        // key. For example, DOB "19800215" with a missing PersonalID, Gender "F"
                        // and PostalCode "0150" gives "19800215##F#0150".
                        key = dob + "#" + pn + "#" + gend + "#" + poco;
                        // Only the first row for each ID is kept, and this check stops Add from
                        // throwing ArgumentException on a repeated key.
                        if (!patientDetailsByID.ContainsKey(pid))
                            patientDetailsByID.Add(pid, key);
                    }
                }
            }
            // Keys are the trimmed patient IDs. An empty patient table yields an empty dictionary.
            return patientDetailsByID;
        }

    }
}

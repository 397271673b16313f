/*
 * Reads diagnosis records from one of several EPR back ends over an OLE DB connection and copies
 * them into a DataTable named Diagnose with a fixed set of string columns. GetDiagnoseData builds
 * a WHERE clause from placeholder tokens, rewrites the tokens into the column names of the
 * selected system, runs that system's query, then copies each result row into the table,
 * formatting dates and mapping version codes. The caller's patient, care provider and argument
 * filters are SQL fragments written with those token names, not plain values. PatientHasDiabetes
 * and LoadPatientDiagnosesToDictionary call GetDiagnoseData and then search or key the copied
 * rows.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Windows.Forms;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;
using RaltaZa.Properties;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Contains all the main data functions solving data from EPR to datagridview/telrelix tables
    /// </summary>
    public static class Diagnose
    {
        #region Functions
        /// <summary>
        /// Check if patient current or today has diseases in diagnose. (Current diagnoses registered in EPR)
        /// </summary>
        public static bool PatientHasDiabetes(EPRtypes EPRsystem, string PatientID, OleDbConnection connOleDb)
        {
            // A fresh DataSet is needed so that the Diagnose table GetDiagnoseData adds is the
            // only table, which makes it Tables[0] in the loop below.
            DataSet databaseTablesEPR = new DataSet();
            // The early lower bound together with today as the upper bound covers all history up
            // to today; branches that append 23:59:59 to the upper bound include the whole of
            // today.
            DateTime fromDate = new DateTime(1900, 1, 1);
            DateTime toDate = DateTime.Today;
            // PatientID goes in as a filter fragment, not a bare ID: for example "PatientID='123'"
            // is wrapped in AND (...) and its token is rewritten to the system's patient column.
            // The empty care provider and argument strings add no condition.
            DataSet Diagnoses = GetDiagnoseData(EPRsystem, PatientID, "", fromDate, toDate, "", connOleDb, null, databaseTablesEPR);
            foreach (DataRow diagrow in Diagnoses.Tables[0].Rows)
            {
                // A row matches on either code, but only if the version check below also passes.
                if (diagrow["DiagCode"].ToString() == "T89" | diagrow["DiagCode"].ToString() == "T90")
                {
                    // DiagVersion has already been normalised by GetDiagnoseData, so an Infodoc
                    // "33" arrives here as "ICPC-2". ToUpper makes this side of the comparison
                    // case-insensitive.
                    if (diagrow["DiagVersion"].ToString().ToUpper() == "ICPC-2") return true;
                }
            }
            // Also reached when the query returns no rows, or when the system type matches no
            // branch and the table stays empty.
            return false;
        }

        /// <summary>
        /// Extracts Diagnoses to local database tabel : Diagnose
        /// if DiagCode is blank it is diagnose found only in the text field... this is sometimes imported as only "TEXT"... If this string is zero length it is not importet.
        /// </summary>
        public static DataSet GetDiagnoseData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // DateField, FromDate and ToDate are placeholders that every branch replaces with
                // its own column name and date literal.
                var whereString = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // Each non-empty filter is appended verbatim inside parentheses, so it must be
                // written with the token names. For example CareProviderID "CareProviderID='AB'"
                // becomes "... AND (CareProviderID='AB')" before the rewrite.
                if (PatientID != "") whereString += " AND (" + PatientID + ")";
                if (CareProviderID != "") whereString += " AND (" + CareProviderID + ")";
                if (Argument != "") whereString += " AND (" + Argument + ")";

                DataTable dt = new DataTable();
                // Adding the table by name throws if EPRtables already holds a Diagnose table, so
                // each call needs a DataSet without one.
                dt = EPRtables.Tables.Add("Diagnose");
                dt.Columns.AddRange(new[]{ new DataColumn("Date",typeof(string)), new DataColumn("PatientID",typeof(string)),
                            new DataColumn("CareProviderID", typeof(string)), new DataColumn("Signature",typeof(string)), 
                            new DataColumn("DiagCode",typeof(string)), new DataColumn("DiagText",typeof(string)),
                            new DataColumn("DiagVersion",typeof(string)), new DataColumn("ContactID",typeof(string))});

                //Variables for query
                string sql = "";
                // These stay empty when EPRsystem matches no branch, so the copy loop adds nothing
                // and an empty Diagnose table is returned.
                DataTable dataTableEPR = new DataTable();
                // Only the Vision branch fills this user table. For all other systems it is passed
                // empty to OperatorIDtoInit.
                DataTable opDataTable = new DataTable();

                //DIAGNOSE
                if (EPRsystem == EPRtypes.Infodoc)  //Infodoc 6.1..
                {
                    // The connection is opened only if closed, and nothing here closes it again;
                    // closing is left to the caller.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Replace works on plain substrings across the whole clause, so these words
                    // are rewritten wherever they appear in the caller's fragments, including
                    // inside literals.
                    whereString = whereString.Replace("PatientID", @"IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", @"IDSYS.SYSUSER.Signature");
                    // The upper bound carries 23:59:59 so rows timed later on the ToDate day are
                    // still included.
                    whereString = whereString.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereString = whereString.Replace("DiagCode", @"IDSYS.JouDiagnose.Value").Replace("DiagText", @"IDSYS.JouDiagnose.ValueText");

                    // The minEvent subquery keeps, for each note, the lowest event id among events
                    // of type 64, so each diagnosis joins to exactly one session and user. The
                    // left-joined ContactType subquery supplies ContactID as the note id; it is
                    // null when no contact type row matches.
                    sql = @"SELECT ContactType.JouNotatId AS ContactID, IDSYS.JOUKART.RegKontaktID AS PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JouHend.HendDatetm as xDate, 
                            IDSYS.JouDiagnose.Value as DiagCode, IDSYS.JouDiagnose.ValueText as DiagText, IDSYS.JouDiagnose.Classification_JouInfType_Id as DiagVersion 
                            FROM IDSYS.JouDiagnose INNER JOIN
                            IDSYS.JOUNOTAT on IDSYS.JOUNOTAT.JouNotatID = IDSYS.JouDiagnose.JouNotat_Id INNER JOIN
                            IDSYS.JouHend on IDSYS.JouHend.JouHendID = IDSYS.JOUNOTAT.JouHend_Id  INNER JOIN
                            IDSYS.JOUKART on IDSYS.JOUKART.JourID = IDSYS.JouHend.Jou_Id INNER JOIN
                            IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN 
                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN 
                            ( 
                                SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN 
                                IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                                IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                                WHERE SysEventType = 64 
                                GROUP BY IDSYS.JouNotat.JouNotatId 
                            ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN 
                            IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID INNER JOIN 
                            IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID
                            LEFT OUTER JOIN 
                            ( 
                                SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN 
                                IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN 
                                IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id 
                            ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + whereString +
                           " ORDER BY IDSYS.JouKart.RegKontaktID, IDSYS.JouHend.HendDatetm, IDSYS.JouNotat.JouNotatId";


                    // Every branch aliases its columns to PatientID, xDate, DiagCode, DiagText,
                    // DiagVersion, CareProviderID, Signature and ContactID, because the copy loop
                    // reads those names.
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)  //System-X WEBDoc
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Unlike the other branches, the upper date bound here has no time part.
                    whereString = whereString.Replace("DateField", @"DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    whereString = whereString.Replace("PatientID", @"ID").Replace("CareProviderID", @"INIT");
                    whereString = whereString.Replace("DiagCode", @"ICPCNR").Replace("DiagText", @"DIAGN");
                    // CareProviderID comes from the user table's INIT and Signature from the
                    // diagnosis row's INIT. ContactID is always an empty string for this system.
                    sql = @"SELECT ID AS PatientID, DATO AS xDate, ICPCNR AS DiagCode, DIAGN AS DiagText, VER AS DiagVersion, b.INIT AS CareProviderID, d.INIT AS Signature, '' as ContactID
                    FROM DIAGNOSE d JOIN BRUKERE b ON d.USERID=b.USERID " + whereString +
                           " ORDER BY ID, DATO, ICPCNR";
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)  //Vision..
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // Loads user IDs and initials so the copy loop can turn the numeric owner and
                    // writer IDs into initials.
                    sql = @"Select USER_ID, USER_INITIALS FROM SYS_USER";
                    opDataTable = OleDBRelated.GetOleDbData(sql, connOleDb);

                    whereString = whereString.Replace("DateField", "C.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    whereString = whereString.Replace("PatientID", "C.Pat_ID").Replace("CareProviderID", "C.OWNER_ID");
                    whereString = whereString.Replace("DiagCode", "D.Diag_Code").Replace("DiagText", "D.Diag_Name");
                    // The table join conditions come after whereString and start with AND, which
                    // relies on whereString always beginning with WHERE.
                    sql = @"Select C.CONTACT_ID as ContactID, C.Pat_ID as PatientID, C.Owner_ID as Signature, C.WRITER_ID as CareProviderID, 
                                  D.Diag_Code as DiagCode, D.Diag_Name as DiagText, D.DIAGSYS_ID as DiagVersion, C.Cont_TS as xDate
                                  from DIAGCONT DC, CONTACT C, DIAGNOSIS D " + whereString + " AND (DC.Contact_ID=C.Contact_ID) AND (D.Diag_ID=DC.Diag_ID) ORDER BY C.Pat_ID, C.Cont_TS";
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)  //Winmed 5
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Date literals use braces and MM/dd/yyyy with the invariant culture, so the
                    // separators are slashes on every machine locale.
                    whereString = whereString.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    whereString = whereString.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    whereString = whereString.Replace("DiagCode", "ICPCNR").Replace("DiagText", "BESKR");
                    // STR turns the numeric code set into text, so the "3" replacement in the copy
                    // loop can act on it; the later Trim removes surrounding spaces.
                    sql = @"SELECT PASIENTID AS PatientID, DATO AS xDate, ICPCNR AS DiagCode, BESKR AS DiagText, STR(KODEVERK) as DiagVersion, SIGNATUR AS CareProviderID, SIGNATUR AS Signature, '' as ContactID
                    FROM Tbl00004 " + whereString + " ORDER BY PASIENTID, DATO, ICPCNR";
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)  //WinMed3
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // Date is bracketed as a column name; the upper bound again includes the whole
                    // last day.
                    whereString = whereString.Replace("DateField", @"[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereString = whereString.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    whereString = whereString.Replace("DiagCode", "diagnoseCode").Replace("DiagText", "diagnoseName");
                    sql = @"SELECT patientId AS PatientID, [date] AS xDate, diagnoseCode AS DiagCode, diagnoseName AS DiagText, diagnoseType as DiagVersion, 
                    usersign AS CareProviderID, signature AS Signature, contactId as ContactID
                    FROM Diagnoses " + whereString + " ORDER BY patientId, [date], diagnoseCode";
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)  //Opus
                {
                    //This is in fact not a diagnose table but a tabel containing sicknotes for diagnoses.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    whereString = whereString.Replace("DateField", @"RegDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereString = whereString.Replace("PatientID", "Patient_ID").Replace("CareProviderID", "User_ID");
                    // DiagCode has no column in this system, so the token is removed. Any caller
                    // condition on DiagCode is therefore left with no column name.
                    whereString = whereString.Replace("DiagCode", "").Replace("DiagText", "FieldName");
                    // whereString2 rebuilds the Argument clause as it looks after the rewrite. The
                    // strip below finds it only when Argument is non-empty and DiagText is its
                    // only token; an empty Argument yields " AND ()", which is never found, so
                    // nothing is removed.
                    var whereString2 = " AND (" + Argument.Replace("DiagText", "FieldName") + ")";
                    // The inner query drops the Argument clause, because FieldName exists only in
                    // the joined HealthField table, and groups by patient so each patient has one
                    // Health row built from column maxima. The outer query reuses the full clause,
                    // with WHERE turned into AND, after PropValue=1.
                    sql = @"SELECT Patient_ID as PatientID, RegDate AS xDate, '' as DiagCode, FieldName DiagText, '' as DiagVersion, 
                    Employee_ID as CareProviderID, [User_ID] as Signature, '' as ContactID
                    FROM HealthProp
                    inner join HealthField on HealthProp.HealthField_ID=HealthField.HealthFieldID
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
						MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes, MAX(Employee_ID) as Employee_ID 
						from Health " + whereString.Replace(whereString2, "") + @" GROUP BY Patient_ID) Health ON HealthProp.Health_ID=Health.HealthID
                    where PropValue=1 " + whereString.Replace("WHERE", "AND") + " ORDER BY Patient_ID, RegDate";
                    dataTableEPR = OleDBRelated.GetOleDbData(sql, connOleDb);
                }

                // Copies each source row into the shared Diagnose table. Columns that are DBNull
                // in the source stay DBNull in the copy instead of becoming empty strings.
                foreach (DataRow datarow in dataTableEPR.Rows)
                {
                    DataRow dr = dt.NewRow();
                    if (datarow["PatientID"] != DBNull.Value) dr["PatientID"] = datarow["PatientID"].ToString().Trim();
                    if (datarow["xDate"] != DBNull.Value)
                    {
                        // The direct cast requires the provider to return xDate as a DateTime; a
                        // string-typed column would throw here and the exception would propagate.
                        DateTime xDatetime = (DateTime)datarow["xDate"];
                        // Stored as text in yyyyMMdd HH:mm:ss form;
                        // LoadPatientDiagnosesToDictionary depends on the first eight characters
                        // being the date.
                        dr["Date"] = xDatetime.ToString("yyyyMMdd HH:mm:ss");
                    }
                    if (datarow["DiagCode"] != DBNull.Value) dr["DiagCode"] = datarow["DiagCode"].ToString().Trim();
                    if (datarow["DiagText"] != DBNull.Value) dr["DiagText"] = datarow["DiagText"].ToString().Trim();
                    if (datarow["DiagVersion"] != DBNull.Value)
                    {
                        // Each system maps its own version code to "ICPC-2" by substring
                        // replacement, and WinMed3 only uppercases its stored text. Opus has no
                        // branch here, so its DiagVersion stays DBNull.
                        if (EPRsystem == EPRtypes.Infodoc) dr["DiagVersion"] = datarow["DiagVersion"].ToString().Trim().Replace("33", "ICPC-2");
                        if (EPRsystem == EPRtypes.SystemX) dr["DiagVersion"] = datarow["DiagVersion"].ToString().Trim().Replace("2", "ICPC-2");
                        if (EPRsystem == EPRtypes.Vision) dr["DiagVersion"] = datarow["DiagVersion"].ToString().Trim().Replace("11", "ICPC-2");
                        if (EPRsystem == EPRtypes.Winmed2) dr["DiagVersion"] = datarow["DiagVersion"].ToString().Trim().Replace("3", "ICPC-2");
                        if (EPRsystem == EPRtypes.WinMed3) dr["DiagVersion"] = datarow["DiagVersion"].ToString().Trim().ToUpper();
                    }
                    // Both ID columns go through OperatorIDtoInit with the user table, which holds
                    // rows only for Vision.
                    if (datarow["CareProviderID"] != DBNull.Value) dr["CareProviderID"] = StringManipulation.OperatorIDtoInit(datarow["CareProviderID"].ToString().Trim(), opDataTable);
                    if (datarow["Signature"] != DBNull.Value) dr["Signature"] = StringManipulation.OperatorIDtoInit(datarow["Signature"].ToString().Trim(), opDataTable);
                    if (datarow["ContactID"] != DBNull.Value) dr["ContactID"] = datarow["ContactID"].ToString().Trim();
                    dt.Rows.Add(dr);
                }

                // Returns the same DataSet the caller passed in, now holding the filled Diagnose
                // table.
                return EPRtables;
            }
            catch (Exception)
            {
                // The bare throw rethrows the exception unchanged with its stack trace, and the
                // connection is left in whatever state the failure reached.
                throw;
            }
        }

        /// <summary>
        /// Loads Diagnoses into a dictionary
        /// </summary>
        public static Dictionary<string, string> LoadPatientDiagnosesToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            Dictionary<string, string> PatientDiagnoseDictionary = new Dictionary<string, string>();
            DataSet dsEPR2Med = new DataSet();
            // A new DataSet is used so that the Diagnose table added here is Tables[0] below.
            dsEPR2Med = GetDiagnoseData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, dsEPR2Med);

            // patdiagkey is assigned again at the start of every row that has a PatientID, so no
            // part of a key carries over from the previous row.
            string patdiagkey = "";
            // Rows without a PatientID or a Date add no entry.
            foreach (DataRow drEPR2MedPats in dsEPR2Med.Tables[0].Rows)
            {
                if (drEPR2MedPats["PatientID"] != DBNull.Value)
                {
                    // The key is built as PatientID#date#signature#code#text. For example, patient
                    // "123", signature "AB", code "T90" and text "X" give "123#yyyyMMdd#AB#T90#X"
                    // with the eight date digits.
                    patdiagkey = drEPR2MedPats["PatientID"].ToString().Trim() + "#"; //No need to translate to TelrelixID
                    if (drEPR2MedPats["Date"] != DBNull.Value)
                    {
                        // Takes only the date part of the stored "yyyyMMdd HH:mm:ss" text, so
                        // diagnoses at different times on the same day share a key.
                        patdiagkey += drEPR2MedPats["Date"].ToString().Substring(0, 8);
                        string sign = "";
                        // A missing signature, code or text becomes an empty segment, so the key
                        // always has five #-separated parts.
                        if (drEPR2MedPats["Signature"] != DBNull.Value) sign = drEPR2MedPats["Signature"].ToString();

                        patdiagkey = patdiagkey + "#" + sign;
                        string diag = "";
                        string diagCode = "";
                        string diagText = "";
                        if (drEPR2MedPats["DiagCode"] != DBNull.Value) diagCode = drEPR2MedPats["DiagCode"].ToString().Trim();
                        if (drEPR2MedPats["DiagText"] != DBNull.Value) diagText = drEPR2MedPats["DiagText"].ToString().Trim();
                        diag = diagCode + "#" + diagText;
                        patdiagkey = patdiagkey + "#" + diag;

                        // Rows whose key already exists are skipped, so duplicate diagnoses on the
                        // same day, by the same signer and with the same code and text, count
                        // once.
                        if (!PatientDiagnoseDictionary.ContainsKey(patdiagkey))
                            PatientDiagnoseDictionary.Add(patdiagkey, "");
                    }
                }
            }

            // All values are empty strings; callers only use the keys.
            return PatientDiagnoseDictionary;
        }

        #endregion
    }
}

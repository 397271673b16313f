/*
 * Reads patients' diagnosis records from one of several patient record databases, chosen by an
 * EPRtypes value, and returns them in a common "Diagnose" table. GetDiagnoseData builds a WHERE
 * clause from generic placeholder words. It rewrites those words into the chosen database's column
 * names, runs a query through the shared OLE DB helper, and copies each result row into the common
 * table. On the way it trims the text, formats the date uniformly and, for several databases,
 * translates the coding-system value. PatientHasDiabetes and LoadPatientDiagnosesToDictionary each
 * call it with a fresh DataSet and then read the table it adds.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Holds no state; each method works only from its arguments and the database.
    /// </summary>
    public static class Diagnose
    {
        /// <summary>
        /// Searches every diagnosis from the first day of 1900 through today. PatientID is inserted
        /// into the WHERE clause as it stands, so it must be a condition such as PatientID='42',
        /// not a bare id. Returns false when no row qualifies.
        /// </summary>
        public static bool PatientHasDiabetes(EPRtypes EPRsystem, string PatientID, OleDbConnection connOleDb)
        {
            // henter ut diagnosene til pasienten, og returnerer true dersom pasienten har diabetes(T89 / T90)
            DataSet dsDiagnoseData = new System.Data.DataSet();
            DateTime FromDate = new DateTime(1900, 1, 1);
            DateTime ToDate = DateTime.Today;
            DataSet dsDiagSet = GetDiagnoseData(EPRsystem, PatientID, "", FromDate, ToDate, "", connOleDb, null, dsDiagnoseData);

            foreach (DataRow rw in dsDiagSet.Tables["Diagnose"].Rows)
            {
                // A matching code is not enough: the row's coding system must also read ICPC-2
                // after the per-database translation in GetDiagnoseData. ToUpper makes that
                // comparison case-insensitive. A null version turns into an empty string and never
                // matches.
                if (rw["DiagCode"].ToString() == "T89" || rw["DiagCode"].ToString() == "T90")
                {
                    if (rw["DiagVersion"].ToString().ToUpper() == "ICPC-2")
                        return true;
                }
            }
            return false;
        }

        /// <summary>
        /// PatientID, CareProviderID and Argument are SQL condition fragments, not plain values,
        /// and each non-empty one is joined with AND. EPRtables must not already contain a table
        /// named Diagnose, because Tables.Add throws DuplicateNameException on a repeated name.
        /// </summary>
        public static DataSet GetDiagnoseData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, 
            string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            
            try
            {

                // DateField, FromDate and ToDate are placeholders. Each branch below swaps them,
                // along with PatientID, CareProviderID, DiagCode and DiagText inside the caller's
                // fragments, for real column names and literals. Example: PatientID
                // "PatientID='42'" first gives "WHERE (DateField>=FromDate AND DateField<=ToDate)
                // AND (PatientID='42')", and only then are the names rewritten.
                string WhereStr = "WHERE (DateField>=FromDate AND DateField<=ToDate)";

                if (PatientID != "")
                    WhereStr += " AND (" + PatientID + ")";
                if(CareProviderID != "")
                    WhereStr += " AND (" + CareProviderID + ")";
                if (Argument != "")
                    WhereStr += " AND (" + Argument + ")";
                
                DataTable dtDiag = new DataTable();
                
                // The table is added to the caller's DataSet so its rows are reachable after
                // return. Every column is a string, so all databases produce rows of the same
                // shape.
                dtDiag = EPRtables.Tables.Add("Diagnose");
                DataColumnCollection dcc = dtDiag.Columns;
                dcc.AddRange(new DataColumn[] { new DataColumn("Date", typeof(String)), new DataColumn("PatientID", typeof(String)),
                    new DataColumn("CareProviderID", typeof(String)), new DataColumn("Signature", typeof(String)),
                    new DataColumn("DiagCode", typeof(String)), new DataColumn("DiagText", typeof(String)),
                    new DataColumn("DiagVersion", typeof(String)), new DataColumn("ContactID", typeof(String)) });
                DataRow rwDiag;

                String queryString = "";
                DataTable dtResult = new DataTable();
                // This table stays empty except in the branch that reads SYS_USER, but it is
                // passed to OperatorIDtoInit for every row in every branch.
                DataTable dtSysUser = new DataTable();

                // Each branch opens the connection only if it is closed and leaves it open
                // afterwards; closing it is up to the caller.
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    WhereStr = WhereStr.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // The upper bound gets 23:59:59 appended so diagnoses recorded at any time on
                    // ToDate are included. The lower bound starts at the beginning of FromDate's
                    // day.
                    WhereStr = WhereStr.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                        .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    WhereStr = WhereStr.Replace("DiagCode", "IDSYS.JouDiagnose.Value").Replace("DiagText", "IDSYS.JouDiagnose.ValueText");
                    // henter diagnoser som er knyttet til innkomst eller avgang
                    queryString = @"SELECT ContactType.JouNotatId AS ContactID, IDSYS.JOUKART.RegKontaktID AS PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JouHend.HendDatetm as xDate, 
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
                            ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " +
                            WhereStr +
                            " ORDER BY IDSYS.JouKart.RegKontaktID, IDSYS.JouNotat.JouNotatId";

                    // For each note the query keeps only the earliest linked system event of type
                    // 64 (the minEvent subquery) and takes the signature from the user of that
                    // event's session. The contact subquery is an outer join, so notes without a
                    // matching contact still appear with a null ContactID.
                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);


                } else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Dates are written as date-only 'yyyy-MM-dd' literals; unlike some other
                    // branches, the upper bound carries no time part.
                    WhereStr = WhereStr.Replace("DateField", "DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'")
                        .Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    WhereStr = WhereStr.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");
                    WhereStr = WhereStr.Replace("DiagCode", "ICPCNR").Replace("DiagText", "DIAGN");

                    // CareProviderID comes from the user table's INIT and Signature from the
                    // diagnosis row's INIT, the two tables being joined on USERID. ContactID is
                    // always an empty string here.
                    queryString = @"SELECT ID AS PatientID, DATO AS xDate, ICPCNR AS DiagCode, DIAGN AS DiagText, VER AS DiagVersion, b.INIT AS CareProviderID, d.INIT AS Signature, '' as ContactID
                    FROM DIAGNOSE d JOIN BRUKERE b ON d.USERID=b.USERID " + WhereStr + " ORDER BY ID, DATO, ICPCNR";
                    
                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);
                }

                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // User ids and initials are loaded first so that owner and writer ids in the
                    // results can later be turned into initials by OperatorIDtoInit.
                    queryString = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    dtSysUser = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);

                    WhereStr = WhereStr.Replace("DateField", "C.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'")
                        .Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    WhereStr = WhereStr.Replace("PatientID", "C.Pat_ID").Replace("CareProviderID", "C.OWNER_ID");
                    WhereStr = WhereStr.Replace("DiagCode", "D.Diag_Code").Replace("DiagText", "D.Diag_Name");

                  // Diagnoses are linked to a contact through the DIAGCONT table
                    queryString = @"Select C.CONTACT_ID as ContactID, C.Pat_ID as PatientID, C.Owner_ID as Signature, C.WRITER_ID as CareProviderID, 
                                  D.Diag_Code as DiagCode, D.Diag_Name as DiagText, D.DIAGSYS_ID as DiagVersion, C.Cont_TS as xDate
                                  from DIAGCONT DC, CONTACT C, DIAGNOSIS D " + WhereStr +
                                  " AND (DC.Contact_ID=C.Contact_ID) AND (D.Diag_ID=DC.Diag_ID) ORDER BY C.Pat_ID, C.Cont_TS";

                    // The three tables are listed with commas and joined by conditions added after
                    // WhereStr with AND. That works because WhereStr always begins with WHERE.
                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);
                    
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Dates go into braces in MM/dd/yyyy form. InvariantCulture keeps the slashes
                    // and digit order the same whatever the machine's culture is.
                    WhereStr = WhereStr.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}")
                        .Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    WhereStr = WhereStr.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    WhereStr = WhereStr.Replace("DiagCode", "ICPCNR").Replace("DiagText", "BESKR");


                    // STR turns the numeric KODEVERK into text, which the row loop trims before
                    // translating it.
                    queryString = @"SELECT PASIENTID AS PatientID, DATO AS xDate, ICPCNR AS DiagCode, BESKR AS DiagText, STR(KODEVERK) as DiagVersion, SIGNATUR AS CareProviderID, SIGNATUR AS Signature, '' as ContactID
                    FROM Tbl00004 " + WhereStr + " ORDER BY PASIENTID, DATO, ICPCNR";

                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);
                
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    WhereStr = WhereStr.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                        .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    WhereStr = WhereStr.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    WhereStr = WhereStr.Replace("DiagCode", "diagnoseCode").Replace("DiagText", "diagnoseName");

                    queryString = @"SELECT patientId AS PatientID, [date] AS xDate, diagnoseCode AS DiagCode, diagnoseName AS DiagText, diagnoseType as DiagVersion, 
                    usersign AS CareProviderID, signature AS Signature, contactId as ContactID
                    FROM Diagnoses " + WhereStr + " ORDER BY patientId, [date], diagnoseCode";

                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // The end of ToDate is made inclusive by appending 23:59:59, as in other
                    // branches.
                    WhereStr = WhereStr.Replace("DateField", "RegDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                        .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    WhereStr = WhereStr.Replace("PatientID", "Patient_ID").Replace("CareProviderID", "User_ID");
                    // The DiagCode placeholder is removed outright, since the query selects an
                    // empty code; DiagText maps to the FieldName column.
                    WhereStr = WhereStr.Replace("DiagCode", "").Replace("DiagText", "FieldName");
                    // newArg rebuilds the Argument fragment as it appears in WhereStr, provided
                    // Argument uses no placeholder other than DiagText. Example:
                    // "DiagText='Diabetes'" gives " AND (FieldName='Diabetes')". With an empty
                    // Argument it becomes " AND ()", which is not found, so nothing is removed
                    // below.
                    string newArg = " AND (" + Argument.Replace("DiagText", "FieldName") + ")";

                  // Diagnoses are the last healthfield examined
                    queryString = @"SELECT Patient_ID as PatientID, RegDate AS xDate, '' as DiagCode, FieldName DiagText, '' as DiagVersion, 
                    Employee_ID as CareProviderID, [User_ID] as Signature, '' as ContactID
                    FROM HealthProp
                    inner join HealthField on HealthProp.HealthField_ID=HealthField.HealthFieldID
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
						MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes, MAX(Employee_ID) as Employee_ID 
						from Health " + WhereStr.Replace(newArg, "") + " GROUP BY Patient_ID) Health ON HealthProp.Health_ID=Health.HealthID" +
                    @"
                    where PropValue=1 " + WhereStr.Replace("WHERE", "AND") + " ORDER BY Patient_ID, RegDate";

                    // The inner query filters Health rows without the Argument fragment and groups
                    // them by patient, taking MAX of each column separately, so each patient
                    // yields one row with its highest HealthID. The outer query keeps properties
                    // with PropValue=1 and applies the full filter again, with WHERE turned into
                    // AND.
                    dtResult = Utilities.OleDBRelated.GetOleDbData(queryString, connOleDb);
                }
                
                // Every branch's query must return all eight aliases read here. A DBNull source
                // value leaves the target column null. If no branch matched, dtResult is empty and
                // the table stays without rows.
                foreach (DataRow sourceRow in dtResult.Rows)
                {
                    rwDiag = dtDiag.NewRow();

                    if (sourceRow["PatientID"] != DBNull.Value)
                        rwDiag["PatientID"] = sourceRow["PatientID"].ToString().Trim();
                    if (sourceRow["xDate"] != DBNull.Value)
                    {
                        // The cast requires the provider to return xDate as a DateTime. A value at
                        // 14:05 is stored as "yyyyMMdd 14:05:00", so the first eight characters
                        // are always the day.
                        DateTime xDate = (DateTime)sourceRow["xDate"];
                        rwDiag["Date"] = xDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                    
                    
                    if (sourceRow["DiagCode"] != DBNull.Value)
                        rwDiag["DiagCode"] = sourceRow["DiagCode"].ToString().Trim();
                    if (sourceRow["DiagText"] != DBNull.Value)
                        rwDiag["DiagText"] = sourceRow["DiagText"].ToString().Trim();
                    // Translation is a substring Replace on the trimmed text: "2" becomes "ICPC-2"
                    // in one branch, "11" and "33" in others, and WinMed3 values are only
                    // upper-cased. The Opus branch has no case here, so its DiagVersion stays
                    // null.
                    if (sourceRow["DiagVersion"] != DBNull.Value)
                    {
                        if (EPRsystem == EPRtypes.Infodoc)
                            rwDiag["DiagVersion"] = sourceRow["DiagVersion"].ToString().Trim().Replace("33", "ICPC-2");
                        if (EPRsystem == EPRtypes.SystemX)
                            // I SystemX fins denne lista: '0' = 'Fritekst', '1' = 'ICD10', '2' = 'ICPC2', '3' = 'WHO'
                            rwDiag["DiagVersion"] = sourceRow["DiagVersion"].ToString().Trim().Replace("2", "ICPC-2");
                        if (EPRsystem == EPRtypes.Vision)
                            // I Vision fins denne lista: '11' = 'ICPC2', '15' = 'ICD-9', '17' = 'ICD-8', '19' = 'IDC-10'
                            rwDiag["DiagVersion"] = sourceRow["DiagVersion"].ToString().Trim().Replace("11", "ICPC-2");
                        if (EPRsystem == EPRtypes.Winmed2)
                            rwDiag["DiagVersion"] = sourceRow["DiagVersion"].ToString().Trim().Replace("3", "ICPC-2");
                        if (EPRsystem == EPRtypes.WinMed3)
                            rwDiag["DiagVersion"] = sourceRow["DiagVersion"].ToString().Trim().ToUpper();
                    }
                    // With an empty dtSysUser, which is every branch but the SYS_USER one,
                    // OperatorIDtoInit is still called with that empty table.
                    if (sourceRow["CareProviderID"] != DBNull.Value)
                        rwDiag["CareProviderID"] = StringManipulation.OperatorIDtoInit(sourceRow["CareProviderID"].ToString().Trim(), dtSysUser);
                    if (sourceRow["Signature"] != DBNull.Value)
                        rwDiag["Signature"] = StringManipulation.OperatorIDtoInit(sourceRow["Signature"].ToString().Trim(), dtSysUser);
                    if (sourceRow["ContactID"] != DBNull.Value)
                        rwDiag["ContactID"] = sourceRow["ContactID"].ToString().Trim();
                    dtDiag.Rows.Add(rwDiag);
                }


                // Returns the same DataSet that was passed in, now holding the filled Diagnose
                // table.
                return EPRtables;
            
            }
            catch (Exception)
            {
                // Rethrows the caught exception unchanged, keeping its original stack trace.
                throw;
            }
                

        }

        /// <summary>
        /// The dictionary acts as a set of keys; values are always empty strings. connOdbc is only
        /// passed through.
        /// </summary>
        public static Dictionary<string, string> LoadPatientDiagnosesToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate,
            string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
        // denne metoden returnerer en ordbok med pid / diagosedato / diagnosekode som nøkkel
            Dictionary<string, string> PatientDiagnoses = new Dictionary<string, string>();
            DataSet dsDiagnoseData = new System.Data.DataSet();
            dsDiagnoseData = GetDiagnoseData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, dsDiagnoseData);
            string diagnoseKey = "";
            
            // Tables[0] is the Diagnose table, because the DataSet was new before GetDiagnoseData
            // added it.
            foreach (DataRow rw in dsDiagnoseData.Tables[0].Rows)
            {
                // Rows missing either PatientID or Date are skipped entirely.
                if (rw["PatientID"] != DBNull.Value)
                {
                    diagnoseKey = rw["PatientID"].ToString().Trim() + "#";
                    if (rw["Date"] != DBNull.Value)
                    {
                        // Only the yyyyMMdd part is kept, so the same diagnosis recorded twice on
                        // one day by the same signer gives one key.
                        diagnoseKey += rw["Date"].ToString().Substring(0, 8);
                        string sig = "";
                        if (rw["Signature"] != DBNull.Value)
                            sig = rw["Signature"].ToString();
                        diagnoseKey += "#" + sig;
                        String strOneDiag = "";
                        String strDiagCode = "";
                        String strDiagText = "";
                        if (rw["DiagCode"] != DBNull.Value)
                            strDiagCode = rw["DiagCode"].ToString().Trim();
                        if (rw["DiagText"] != DBNull.Value)
                            strDiagText = rw["DiagText"].ToString().Trim();
                        strOneDiag = strDiagCode + "#" + strDiagText;

                        // Example key: "42#yyyyMMdd#AB#T90#Diabetes". A missing signature, code or
                        // text leaves an empty part between the # signs.
                        diagnoseKey += "#" + strOneDiag;

                        // Repeated keys are skipped, since Dictionary.Add would throw
                        // ArgumentException on a duplicate.
                        if (!PatientDiagnoses.ContainsKey(diagnoseKey))
                            PatientDiagnoses.Add(diagnoseKey, ""); //must have value, doesn't matter what
                    }
                }
            }

            return PatientDiagnoses;

        }
        
    }
}

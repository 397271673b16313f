/*
 * Extracts standing prescriptions from one of several EPR database schemas over an OleDb
 * connection and appends them as a new StandingPrescription table of string columns in the
 * caller's DataSet. A single method builds a placeholder WHERE clause and rewrites its tokens into
 * the chosen system's column names and date formats. It then runs a system-specific query whose
 * aliases match one shared column set and copies each result row into the new table. In the Opus
 * branch the source holds free text, so each word is looked up against ATC lists and every match
 * becomes its own row, from journal notes and from each patient's latest health record. A closed
 * connection is opened and left open for the caller.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Stateless static holder; all work happens in the one method, so it can be called from any
    /// thread as long as each call gets its own DataSet and connection.
    /// </summary>
    public static class StandingPrescription
    {
        /// <summary>
        /// The function collects the standing prescriptions made in the given date range 
        /// for the given cases (PatientIDs).
        /// </summary>
        /// <param name="EPRsystem">The EPR system in use (Infodoc, SystemX, Vision, WinMed2, WinMed3, Opus)</param>
        /// <param name="PatientID">A (_","_" seperated) list of patient IDs for the cases for which to collect the data.</param>
        /// <param name="CareProviderID">Not used when collecting standing prescriptions</param>
        /// <param name="FromDate">Start date to collect data from</param>
        /// <param name="ToDate">End date to collect data from</param>
        /// <param name="Argument">Not used when collecting standing prescriptions</param>
        /// <param name="connOleDb">OleDBConnection to use in relation to collecting data from the EPR database</param>
        /// <param name="connOdbc">ODBCConnection (not used when collecting standing prescriptions)</param>
        /// <param name="EPRtables">Dataset containing all the tables</param>
        /// <returns>DataSet with StandingPrescription table included</returns>
        public static DataSet GetStandingPrescriptionData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument,
                        OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // The catch at the end only rethrows, so any failure (query, cast or duplicate table
            // name) reaches the caller unchanged and leaves EPRtables possibly holding an empty or
            // partly filled StandingPrescription table.
            try
            {
                // Where clause
                string sqlWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // PatientID is pasted in as a raw SQL condition, not as a list of values. Every
                // literal occurrence of the tokens PatientID or CareProviderID in it is later
                // rewritten to the target system's column, so a caller condition such as
                // PatientID='7' becomes IDSYS.JouKart.RegKontaktID='7' for Infodoc or ID='7' for
                // SystemX. An empty string leaves only the date clause.
                if (PatientID != "") sqlWhere = sqlWhere + " AND (" + PatientID + ")";

                // Prepare datatable to hold the extracted data
                DataTable StandingPrescription = new DataTable();
                // Tables.Add creates the table inside EPRtables, which owns it from then on.
                // Calling this method twice with the same DataSet throws, because a table with
                // this name already exists.
                StandingPrescription = EPRtables.Tables.Add("StandingPrescription");
                // Every target column is a string, so dates, flags and numbers from all systems
                // are reduced to text in the final copy loop.
                StandingPrescription.Columns.AddRange(new DataColumn[]{
                                                                new DataColumn("Date", typeof(System.String)),
                                                                new DataColumn("PatientID", typeof(System.String)),
                                                                new DataColumn("CareProviderID", typeof(System.String)),
                                                                new DataColumn("Signature", typeof(System.String)),
                                                                new DataColumn("ATC", typeof(System.String)),
                                                                new DataColumn("REIT", typeof(System.String)),
                                                                new DataColumn("MedText", typeof(System.String)),
                                                                new DataColumn("MedType", typeof(System.String)),
                                                                new DataColumn("Strength", typeof(System.String)),
                                                                new DataColumn("PkSize", typeof(System.String)),
                                                                new DataColumn("PkNum", typeof(System.String)),
                                                                new DataColumn("RefCode", typeof(System.String)),
                                                                new DataColumn("DSSN", typeof(System.String)),
                                                                new DataColumn("DSSNshort", typeof(System.String)),
                                                                new DataColumn("Standing", typeof(System.String)),
                                                                new DataColumn("SepDate", typeof(System.String)),
                                                                new DataColumn("ContactID", typeof(System.String))
                                                                });

                // Collect data from the EPR database
                string strSQL = "";
                // If EPRsystem matches none of the branches below, dt stays empty, the final loop
                // adds nothing and the caller gets an empty StandingPrescription table.
                DataTable dt = new DataTable();

                // Each branch opens the shared OleDb connection only when it is Closed and never
                // closes it, so the caller keeps ownership. connOdbc, CareProviderID and Argument
                // are never read.
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // Dates are written as yyyyMMdd text, and the end bound gets 23:59:59 appended
                    // so records from any time on the ToDate day are included. A ToDate on day D
                    // becomes '<D as yyyyMMdd> 23:59:59'. The replacement text contains none of
                    // the remaining tokens, so the order of these Replace calls does not matter.
                    sqlWhere = sqlWhere.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                                    .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    // Extract the standing prescriptions from the EPR database
                    strSQL = @"SELECT SysEventType, IDSYS.SYSUSER.Signature as CareProviderID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.JOUHEND.HendDatetm as xDate,
                            IDSYS.JouRpPrescription.ATC, IDSYS.JOUHEND.JouHendID, IDSYS.JouRpPrescription.Name as MedText, IDSYS.JouRpPrescription.Form as MedType, IDSYS.JouRpPrescription.Strength as Strength,
                            IDSYS.JouRpPrescription.QuantityStr as PkSize, IDSYS.JouRpPrescription.NumberPackages as PkNum, IDSYS.JouRpPrescription.Paragraph as RefCode, IDSYS.JouRpPrescription.Reit, ContactType.JouNotatId as ContactID,
                            IDSYS.JouRpPrescription.ProductNR, IDSYS.JouRpPrescription.SepositDatetm as SepDate, IDSYS.JouRpPrescription.RpType as Standing, IDSYS.JouRpPrescription.DSSN, '' as DSSNshort
                            FROM IDSYS.JouRpPrescription INNER JOIN
                            IDSYS.JOUNOTAT ON IDSYS.JouRpPrescription.JouNotat_Id=IDSYS.JOUNOTAT.JouNotatId INNER JOIN
                            IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID INNER JOIN
                            IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id=IDSYS.JOUKART.JourID INNER JOIN 
                            IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN 
                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN 
                            (  
                                SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN 
                                IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                                IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                                WHERE SysEventType = 64 
                                GROUP BY IDSYS.JouNotat.JouNotatId 
                            ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN
                            IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id=IDSYS.SYSSESSION.SysSessionId INNER JOIN
                            IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id=IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN 
                            ( 
                                SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN 
                                IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN 
                                IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id 
                            ) AS ContactType ON ContactType.JouNotatId = IDSYS.JOUNOTAT.JouNotatId " + sqlWhere + " AND SysEventType=64 AND IDSYS.JouRpPrescription.RpType=1";
                    // The query keeps one row per prescription by joining each note only to its
                    // lowest SysEventID of type 64, found by the minEvent subquery, and through
                    // that event's session to a single user. The WHERE built above always comes
                    // first, so the trailing AND conditions attach to it. RpType=1 means every
                    // Infodoc row carries 1 in the Standing column.
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("(DateField>=FromDate AND DateField<=ToDate) AND ", "").Replace("WHERE (DateField>=FromDate AND DateField<=ToDate)", "");
                    // The two Replace calls above drop the date condition entirely, so this system
                    // is queried without any date range. The longer pattern must run first. With a
                    // patient condition it leaves WHERE (condition); without one, only the second
                    // pattern matches and the clause becomes empty, so no dangling AND or bare
                    // WHERE reaches the SQL.
                    sqlWhere = sqlWhere.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");

                    // Extract the standing prescriptions from the EPR database
                    strSQL = @"SELECT ID as PatientID, DATO as xDate, INIT as CareProviderID, INIT AS Signature, MEDLEXT.ATCCODE as ATC, REIT, 
                            MED as MedText, MTYPE as MedType, STYRKE as Strength, UNITNUMBER as PkSize, 
                            VOLUME as PkNum, PUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, True as Standing, '' as ContactID, 
                            SEPDATE as SepDate FROM MEDFASTE 
                            JOIN MEDLEXT ON MEDFASTE.MEDLNUMB = MEDLEXT.MEDLNUMB
                            " + sqlWhere + " ORDER BY ID, MEDLEXT.ATCCODE";
                    // Result columns are aliased to the shared names (PatientID, xDate,
                    // CareProviderID, ...) that the final copy loop reads; Standing is the literal
                    // True for every row of MEDFASTE.
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "P.OWNER_ID");
                    // Instead of a FromDate–ToDate range, the clause keeps prescriptions that
                    // started strictly before the end of ToDate and have no PRES_SEP_TS or one at
                    // or after that moment. In effect this is the set still active at the end of
                    // ToDate; FromDate is not used here.
                    sqlWhere = sqlWhere.Replace("(DateField>=FromDate AND DateField<=ToDate)", "(PRES_INIT_TS<'" + ToDate.ToString("yyyy-MM-dd 23:59:59") +
                                "') AND (PRES_SEP_TS IS NULL OR PRES_SEP_TS>='" + ToDate.ToString("yyyy-MM-dd 23:59:59") + "')");

                    // Extract the standing prescriptions from the EPR database
                    strSQL = @"select PAT_ID as PatientID, PRES_INIT_TS as xDate, P.WRITER_ID as CareProviderID, P.OWNER_ID as Signature, 
                            ATC_CODE as ATC, PRES_REIT as REIT, M.NAME as MedText, FORMAT as MedType, STR as Strength, MP_SIZE PkSize, Pack_count as PkNum,
                            PRES_POINT as RefCode, PRES_USAGE as DSSN, PRES_SHORTDOS as DSSNshort, PRES_SEP_TS as SepDate, '' as ContactID, Pres_active as Standing  
                            from PRESCRIPT P INNER JOIN MED_PACK MP ON P.PACK_ID = MP.PACK_ID 
                            INNER JOIN MED M ON MP.MED_ID = M.MED_ID " + sqlWhere + " ORDER BY PAT_ID, ATC_CODE";
                    // Pres_active is passed through as the Standing value, so this is the only
                    // branch where that column comes straight from a per-row source field.
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("(DateField>=FromDate AND DateField<=ToDate) AND ", "").Replace("WHERE (DateField>=FromDate AND DateField<=ToDate)", "");
                    // As for SystemX, the date condition is removed before the column tokens are
                    // rewritten, so only the patient condition (if any) filters Tbl00092.
                    sqlWhere = sqlWhere.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");

                    // SepDate is returned as a typed NULL so the column exists for the final loop,
                    // which then leaves the target SepDate empty for every row.
                    strSQL = @"SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, ATCNR as ATC, REIT, MEDIKAMENT as MedText, TYPE as MedType, STYRKE as Strength, ANTALL PkSize, 
                            ANTPK PkNum, REFPUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, FASTMED as Standing, '' as ContactID, CAST(NULL as Date) as SepDate FROM Tbl00092 " + sqlWhere + " ORDER BY PASIENTID, ATC";
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    // FromDate and ToDate bound startdate using the same yyyyMMdd and 23:59:59
                    // pattern as the Infodoc branch.
                    sqlWhere = sqlWhere.Replace("DateField", "startdate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                                    .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    // Standing is returned empty here and is set to True for this system in the
                    // final loop.
                    strSQL = @"SELECT patientId as PatientID, startdate as xDate, usersign as CareProviderID, signature AS Signature, atcCode as ATC, '' as REIT, medName as MedText, type as MedType, strength as Strength, number as PkSize, 
                            '' as PkNum, '' as RefCode, ddd as DSSN, '' as DSSNshort, '' as Standing, contactId as ContactID, CAST(NULL as Date) as SepDate FROM CurrentMed " + sqlWhere + " ORDER BY patientId, atcCode";
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    // Open a connection to the database
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();

                    // Generate the sql condition string
                    sqlWhere = sqlWhere.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                                    .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Date tokens are replaced before the column tokens. The resulting clause
                    // still begins with WHERE and is reused for the Health query further down.
                    sqlWhere = sqlWhere.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");

                    // Extract the journal notes with prescriptions from the EPR database
                    strSQL = @"SELECT PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, [USER_ID] as Signature, Tekst as MedText, 
                    '       ' as ATC, '' as REIT, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, 
                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate    
                    FROM Journal WHERE Kode='22200' " + sqlWhere.Replace("WHERE", "AND") + " ORDER BY PID, Dato";
                    // The query already has its own WHERE on Kode, so the clause is joined with
                    // AND in a copy; sqlWhere itself keeps its WHERE. The blank literal columns
                    // give dt the full schema, including PkID, FormGroup, Status, FNR and Gender,
                    // that the word-splitting code copies from.
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    // Collect drug names and place in dictionary 
                    System.Collections.Generic.Dictionary<string, string> dictATC = RaltaZa.Functions.Utilities.StringManipulation.BuildATCdictionary();

                    // Place the medication names and its related ATC code in a string array
                    string[] arrMedATCs = RaltaZa.Functions.Utilities.StringManipulation.BuildATCodeArray();

                    #region translate free text prescriptions via ATC list

                    // Create a temporary table to hold the converted records
                    DataTable dtResult = dt.Clone();

                    // Go through the text and generate be an insert for each medication
                    foreach (DataRow dr in dt.Rows)
                    {
                        // Check that the record is not empty (should not be empty)
                        if (dr["MedText"] != DBNull.Value)
                        {
                            // Get the text of the prescription
                            string strMedText = dr["MedText"].ToString();

                            // Skip inserts that are from resepter
                            if (!strMedText.StartsWith("Resept"))
                            {
                                // Break the text into words and convert into ATC
                                string[] arrWords = strMedText.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                // Each space-separated word is looked up on its own, so a note
                                // naming two drugs yields two rows and a multi-word drug name is
                                // matched only word by word.
                                for (int i = 0; i < arrWords.Length; i++)
                                {
                                    // The per-word try means an exception from a lookup or a row
                                    // copy drops only that word; the rest of the note and the
                                    // other notes are still processed.
                                    try
                                    {
                                        // Get the ATC for the word if any (using FEST and ATC info)
                                        string strATCcode = "";
                                        // The first lookup uses the dictionary; the array-based
                                        // name lookup is tried only when it returns blank after
                                        // trimming.
                                        strATCcode = Functions.Utilities.StringManipulation.GetATCcodeFromFEST(arrWords[i], dictATC);

                                        if (strATCcode.Trim() == "")
                                            strATCcode = Functions.Utilities.StringManipulation.GetATCcodeFromMedicationName(arrWords[i], arrMedATCs);

                                        if (strATCcode != "")
                                        {
                                            // If word is duraphat check whether it is related to treatment described as a prescription 
                                            // by looking at the word preceding and following the word
                                            bool blnToImport = true;
                                            // A duraphat match is imported only when the previous
                                            // word starts with resept or the next word starts with
                                            // tann, compared in lower case.
                                            if (arrWords[i].ToLower() == "duraphat")
                                            {
                                                blnToImport = false;
                                                // At the first word, i - 1 is out of range and the
                                                // exception is swallowed, leaving blnToImport false
                                                // unless the next word qualifies; the same holds for
                                                // i + 1 at the last word.
                                                try { if (arrWords[i - 1].ToLower().StartsWith("resept")) blnToImport = true; }
                                                catch (Exception) { }
                                                try { if (arrWords[i + 1].ToLower().StartsWith("tann")) blnToImport = true; }
                                                catch (Exception) { }
                                            }

                                            // Add to the temp table
                                            if (blnToImport == true)
                                            {
                                                // NewRow comes from dtResult so the row has the
                                                // cloned Opus schema; every other column is carried
                                                // over from the source note row.
                                                DataRow rowTemp = dtResult.NewRow();

                                                if (dr["PatientID"] != DBNull.Value) rowTemp["PatientID"] = dr["PatientID"].ToString().Trim();
                                                if (dr["xDate"] != DBNull.Value) rowTemp["xDate"] = dr["xDate"];
                                                rowTemp["CareProviderID"] = dr["CareProviderID"].ToString().Trim();
                                                rowTemp["Signature"] = dr["Signature"].ToString().Trim();
                                                rowTemp["ATC"] = strATCcode;
                                                // MedText keeps only the matched word, not the whole
                                                // note text, so the final table shows one drug word
                                                // per row.
                                                rowTemp["MedText"] = arrWords[i];
                                                rowTemp["ContactID"] = dr["ContactID"];
                                                rowTemp["REIT"] = dr["REIT"];
                                                rowTemp["MedType"] = dr["MedType"];
                                                rowTemp["Strength"] = dr["Strength"];
                                                rowTemp["PkID"] = dr["PkID"];
                                                rowTemp["PkSize"] = dr["PkSize"];
                                                rowTemp["PkNum"] = dr["PkNum"];
                                                rowTemp["RefCode"] = dr["RefCode"];
                                                rowTemp["DSSN"] = dr["DSSN"];
                                                rowTemp["DSSNshort"] = dr["DSSNshort"];
                                                rowTemp["Standing"] = dr["Standing"];
                                                rowTemp["ContactID"] = dr["ContactID"];
                                                rowTemp["FormGroup"] = dr["FormGroup"];
                                                rowTemp["Status"] = dr["Status"];
                                                rowTemp["FNR"] = dr["FNR"];
                                                rowTemp["Gender"] = dr["Gender"];
                                                rowTemp["SepDate"] = dr["SepDate"];

                                                // Add the record
                                                dtResult.Rows.Add(rowTemp);
                                            }
                                        }
                                    }
                                    catch (Exception) { }
                                }
                            }
                        }
                    }
                    #endregion

                    #region Collect medication from the latest health record of each patient

                    // The same filter is retargeted to the Health table's columns. Because
                    // sqlWhere still begins with WHERE, it is used as-is in the grouping subquery
                    // and again, with Patient_ID qualified as Health.Patient_ID, on the outer
                    // query.
                    sqlWhere = sqlWhere.Replace("PID", "Patient_ID").Replace("Dato", "RegDate");
                    strSQL = @"SELECT DISTINCT Health.Patient_ID as PatientID, [USER_ID] as CareProviderID, [USER_ID] as Signature, RegDate as xDate, MedicamentName, UseOfMedication, Health.Notes, '' as MedText,  
                    '       ' as ATC, '' as REIT, '' as MedText, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, 
                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate, null as PropNB     
                    FROM Health
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID FROM Health 
                        " + sqlWhere + " GROUP BY Patient_ID) Health2 ON Health2.HealthID=Health.HealthID\r\n" +
                    @"                    Left join UseOfMedicament on Health.HealthID=UseOfMedicament.Health_ID
                    left join Medicament on UseOfMedicament.Medicament_ID=Medicament.MedicamentID 
                    " + sqlWhere.Replace("Patient_ID", "Health.Patient_ID") + " ORDER BY Health.Patient_ID, RegDate";
                    // For each patient matching the filter, the subquery keeps the highest
                    // HealthID, and the query joins back to that one record. The left joins keep a
                    // health record that has no medication, with MedicamentName and
                    // UseOfMedication as null.
                    dt = Functions.Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    // Every listed field that is not null is split into words and searched the
                    // same way as journal text; there is no duraphat check and no Resept skip in
                    // this pass.
                    string[] medFields = { "MedicamentName", "UseOfMedication", "PropNB", "Notes" };
                    foreach (DataRow dr in dt.Rows)
                    {
                        for (int z = 0; z < medFields.Length; z++)
                        {
                            // Null fields are skipped before ToString so DBNull never reaches the
                            // word split.
                            if (dr[medFields[z]] != DBNull.Value)
                            {
                                string fieldVal = dr[medFields[z]].ToString();

                                // Break the text into words and convert into ATC
                                string[] arrWords = fieldVal.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                for (int i = 0; i < arrWords.Length; i++)
                                {
                                    try
                                    {
                                        // Get the ATC for the word if any (using FEST and ATC info)
                                        string strATCcode = "";
                                        strATCcode = Functions.Utilities.StringManipulation.GetATCcodeFromFEST(arrWords[i], dictATC);

                                        if (strATCcode.Trim() == "")
                                            strATCcode = Functions.Utilities.StringManipulation.GetATCcodeFromMedicationName(arrWords[i], arrMedATCs);

                                        if (strATCcode != "")
                                        {
                                            // Add to the temp table
                                            DataRow rowTemp = dtResult.NewRow();

                                            // The target row uses dtResult's schema, so columns
                                            // returned only by the health query are not carried
                                            // over, while the placeholder columns are copied like
                                            // in the journal pass.
                                            if (dr["PatientID"] != DBNull.Value) rowTemp["PatientID"] = dr["PatientID"].ToString().Trim();
                                            if (dr["xDate"] != DBNull.Value) rowTemp["xDate"] = dr["xDate"];
                                            rowTemp["CareProviderID"] = dr["CareProviderID"].ToString().Trim();
                                            rowTemp["Signature"] = dr["Signature"].ToString().Trim();
                                            rowTemp["ATC"] = strATCcode;
                                            rowTemp["MedText"] = arrWords[i];
                                            rowTemp["ContactID"] = dr["ContactID"];
                                            rowTemp["REIT"] = dr["REIT"];
                                            rowTemp["MedType"] = dr["MedType"];
                                            rowTemp["Strength"] = dr["Strength"];
                                            rowTemp["PkID"] = dr["PkID"];
                                            rowTemp["PkSize"] = dr["PkSize"];
                                            rowTemp["PkNum"] = dr["PkNum"];
                                            rowTemp["RefCode"] = dr["RefCode"];
                                            rowTemp["DSSN"] = dr["DSSN"];
                                            rowTemp["DSSNshort"] = dr["DSSNshort"];
                                            rowTemp["Standing"] = dr["Standing"];
                                            rowTemp["ContactID"] = dr["ContactID"];
                                            rowTemp["FormGroup"] = dr["FormGroup"];
                                            rowTemp["Status"] = dr["Status"];
                                            rowTemp["FNR"] = dr["FNR"];
                                            rowTemp["Gender"] = dr["Gender"];
                                            rowTemp["SepDate"] = dr["SepDate"];

                                            // Add the record
                                            dtResult.Rows.Add(rowTemp);
                                        }
                                    }
                                    catch (Exception) { }
                                }
                            }
                        }
                    }

                    // From here on only the expanded word rows remain. Journal and health-record
                    // matches are not deduplicated, so the same drug found in both sources gives
                    // two rows.
                    dt = dtResult;
                    
                    #endregion
                }

                // This copy loop is shared by all branches and relies on each query exposing the
                // same aliased column names.
                foreach (DataRow dr in dt.Rows)
                {
                    // Insert into the StandingPrescription table
                    DataRow drNew = StandingPrescription.NewRow();
                    // PatientID stays unset when the source value is null; the other text columns
                    // become empty strings, because DBNull.ToString returns an empty string.
                    if (dr["PatientID"] != DBNull.Value) drNew["PatientID"] = dr["PatientID"].ToString().Trim();
                    // xDate must arrive as a DateTime; any other type makes the cast throw, which
                    // aborts the whole call. A timestamp with time 14:05:30 is stored as its
                    // yyyyMMdd date followed by 14:05:30.
                    if (dr["xDate"] != DBNull.Value) { DateTime dtCurr = (DateTime)dr["xDate"]; drNew["Date"] = dtCurr.ToString("yyyyMMdd HH:mm:ss"); }
                    drNew["CareProviderID"] = dr["CareProviderID"].ToString().Trim();
                    drNew["Signature"] = dr["Signature"].ToString().Trim();
                    drNew["ATC"] = dr["ATC"].ToString().Trim();
                    drNew["REIT"] = dr["REIT"].ToString().Trim();
                    drNew["MedText"] = dr["MedText"].ToString().Trim();
                    drNew["Strength"] = dr["Strength"].ToString().Trim();
                    drNew["PkSize"] = dr["PkSize"].ToString().Trim();
                    drNew["PkNum"] = dr["PkNum"].ToString().Trim();
                    drNew["RefCode"] = dr["RefCode"].ToString().Trim();
                    drNew["DSSN"] = dr["DSSN"].ToString().Trim();
                    drNew["DSSNshort"] = dr["DSSNshort"].ToString().Trim();
                    // WinMed3 returns an empty Standing value, so every row from that system is
                    // marked True here. The other systems keep their own value as text, for
                    // example 1 for Infodoc because of its RpType filter.
                    if (EPRsystem == EPRtypes.WinMed3)
                    {
                        drNew["Standing"] = "True";
                    }
                    else
                    {
                        drNew["Standing"] = dr["Standing"].ToString().Trim();
                    }
                    drNew["ContactID"] = dr["ContactID"].ToString().Trim();
                    // SepDate is formatted like Date; when null (always so for Winmed2, WinMed3
                    // and Opus) the target column stays null.
                    if (dr["SepDate"] != DBNull.Value) { DateTime dtCurr = (DateTime)dr["SepDate"]; drNew["SepDate"] = dtCurr.ToString("yyyyMMdd HH:mm:ss"); }
                    // Rows are added to the table already attached to EPRtables, so the returned
                    // DataSet is the same instance the caller passed in.
                    StandingPrescription.Rows.Add(drNew);
                }

                // Return the data
                return EPRtables;
            }
            catch (Exception)
            {
                // A bare throw rethrows the original exception with its stack trace; nothing is
                // rolled back, and an opened connection stays open.
                throw;
            }
        }
    }
}

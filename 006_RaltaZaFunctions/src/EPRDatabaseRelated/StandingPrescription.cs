/*
 * Builds a table named "StandingPrescription" inside the caller's EPR DataSet, filled from
 * whichever EPR database the EPRtypes value selects. A shared WHERE clause is first written with
 * placeholder tokens (DateField, FromDate, ToDate, PatientID, CareProviderID). Each branch
 * rewrites those tokens into its own column names and literals, runs its SQL through
 * OleDBRelated.GetOleDbData on the OLE DB connection, and leaves a raw table with common aliases
 * such as xDate and ATC. For Opus, prescriptions are instead found word by word in free text by
 * ATC lookup. A last loop copies every raw row into the fixed string columns and returns the
 * DataSet.
 */
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Holds a single stateless static method; all state lives in the DataSet and connection the
    /// caller passes in.
    /// </summary>
    public static class StandingPrescription
    {
        /// <summary>
        /// Method that returns a DataSet with all standing prescriptions in the Epr system
        /// </summary>
        /// <param name="EPRsystem">Which EPR system is being used</param>
        /// <param name="PatientID">The patient ID - txtPID</param>
        /// <param name="CareProviderID">A healthpersonell - txtHPR</param>
        /// <param name="FromDate">Lower limit for date</param>
        /// <param name="ToDate">Upper limit for date</param>
        /// <param name="Argument">Other arguments which should be added to the query</param>
        /// <param name="connOleDb">OleDbConnection for the EPR database</param>
        /// <param name="connOdbc">OdbcConnection for the EPR database</param>
        /// <param name="EPRtables">The EPR Database as a dataset</param>
        /// <returns>The EPR dataset with the StandingPrescription table added</returns>
        public static DataSet GetStandingPrescriptionData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate,
            DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // The clause uses placeholder tokens that only become SQL after a branch's Replace
                // calls. The branches replace whole substrings, so the exact spelling here must
                // match the strings searched for below, such as "(DateField>=FromDate AND
                // DateField<=ToDate) AND ".
                string Conditions = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // PatientID is pasted in as a condition fragment, not as a bare value. It may
                // itself contain the tokens PatientID or CareProviderID, which each branch renames
                // to real columns. For example, "PatientID='42'" gives "... AND (PatientID='42')",
                // which Infodoc turns into "(IDSYS.JouKart.RegKontaktID='42')". An empty string
                // adds nothing, so only the date window remains.
                if (PatientID != "")
                {
                    Conditions += " AND (" + PatientID +")";
                }
                DataTable tbl = new DataTable();
                // Tables.Add throws DuplicateNameException if the DataSet already has a table with
                // this name, so each DataSet can take only one call. The table is added before any
                // query runs, so if a later step throws, an empty table is left behind in
                // EPRtables.
                tbl = EPRtables.Tables.Add("StandingPrescription");
                DataColumnCollection cols = tbl.Columns;
                // Every column is a string, so dates are stored as formatted text ("yyyyMMdd
                // HH:mm:ss"). The trailing numbers give the column positions.
                cols.AddRange(new DataColumn[] { new DataColumn("Date", typeof(System.String)), //0
                                                 new DataColumn("PatientID", typeof(System.String)), //1
                                                 new DataColumn("CareProviderID", typeof(System.String)), //2
                                                 new DataColumn("Signature", typeof(System.String)), //3
                                                 new DataColumn("ATC", typeof(System.String)), //4
                                                 new DataColumn("REIT", typeof(System.String)), //5
                                                 new DataColumn("MedText", typeof(System.String)), //6
                                                 new DataColumn("MedType", typeof(System.String)), //7
                                                 new DataColumn("Strength", typeof(System.String)), //8
                                                 new DataColumn("PkSize", typeof(System.String)), //9
                                                 new DataColumn("PkNum", typeof(System.String)), //10
                                                 new DataColumn("RefCode", typeof(System.String)), //11
                                                 new DataColumn("DSSN", typeof(System.String)), //12
                                                 new DataColumn("DSSNshort", typeof(System.String)), //13
                                                 new DataColumn("Standing", typeof(System.String)), //14
                                                 new DataColumn("SepDate", typeof(System.String)), //15
                                                 new DataColumn("ContactID", typeof(System.String)) });//16

                string cmdsql = "";
                string servername = "";
                // Holds the raw query result under the shared aliases. It stays an empty table if
                // EPRsystem matches none of the branches, and then the returned table has no rows.
                DataTable DIPSdataTable = new DataTable();
                // Each branch opens the shared OLE DB connection only if it is closed and never
                // closes it, so the caller keeps ownership of the connection.
                if (EPRsystem == EPRtypes.Infodoc)
                {

                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    // The renames run before the date rewrite, and no replacement text contains a
                    // later token, so their order is safe here.
                    Conditions = Conditions.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // Dates are compared as text literals. FromDate becomes 'yyyyMMdd' and ToDate
                    // becomes 'yyyyMMdd 23:59:59', so every time on the ToDate day is included.
                    Conditions = Conditions.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The minEvent subquery picks, for each note, the lowest event ID of type 64.
                    // Joining on both that ID and the note ID gives one event, session and user
                    // per prescription, so Signature comes from that first event. The ContactType
                    // join is LEFT OUTER, so notes without a contact still appear. Only rows with
                    // RpType=1 are kept.
                    cmdsql = "SELECT SysEventType, IDSYS.SYSUSER.Signature as CareProviderID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.JOUHEND.HendDatetm as xDate,\r\n                            IDSYS.JouRpPrescription.ATC, IDSYS.JOUHEND.JouHendID, IDSYS.JouRpPrescription.Name as MedText, IDSYS.JouRpPrescription.Form as MedType, IDSYS.JouRpPrescription.Strength as Strength,\r\n                            IDSYS.JouRpPrescription.QuantityStr as PkSize, IDSYS.JouRpPrescription.NumberPackages as PkNum, IDSYS.JouRpPrescription.Paragraph as RefCode, IDSYS.JouRpPrescription.Reit, ContactType.JouNotatId as ContactID,\r\n                            IDSYS.JouRpPrescription.ProductNR, IDSYS.JouRpPrescription.SepositDatetm as SepDate, IDSYS.JouRpPrescription.RpType as Standing, IDSYS.JouRpPrescription.DSSN, '' as DSSNshort\r\n                            FROM IDSYS.JouRpPrescription INNER JOIN\r\n                            IDSYS.JOUNOTAT ON IDSYS.JouRpPrescription.JouNotat_Id=IDSYS.JOUNOTAT.JouNotatId INNER JOIN\r\n                            IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID INNER JOIN\r\n                            IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id=IDSYS.JOUKART.JourID INNER JOIN \r\n                            IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN \r\n                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN \r\n                            (  \r\n                                SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN \r\n                                IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN\r\n                                IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN\r\n                                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID \r\n                                WHERE SysEventType = 64 \r\n                                GROUP BY IDSYS.JouNotat.JouNotatId \r\n                            ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN\r\n                            IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id=IDSYS.SYSSESSION.SysSessionId INNER JOIN\r\n                            IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id=IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN \r\n                            ( \r\n                                SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN \r\n                                IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN \r\n                                IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id \r\n                            ) AS ContactType ON ContactType.JouNotatId = IDSYS.JOUNOTAT.JouNotatId " + Conditions + " AND SysEventType=64 AND IDSYS.JouRpPrescription.RpType=1";

                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    // These two Replace calls drop the date window entirely, and their order
                    // matters. With a patient condition, the first call turns "WHERE (dates) AND
                    // (pid)" into "WHERE (pid)". Without one, the first call finds nothing and the
                    // second removes the whole clause, leaving "". If the second ran first, a
                    // dangling " AND (pid)" would be left.
                    Conditions = Conditions.Replace("(DateField>=FromDate AND DateField<=ToDate) AND ", "").Replace("WHERE (DateField>=FromDate AND DateField<=ToDate)", "");
                    Conditions = Conditions.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");
                    // Standing is the literal True for every row, and rows come back sorted by
                    // patient and ATC code.
                    cmdsql = @"SELECT ID as PatientID, DATO as xDate, INIT as CareProviderID, INIT AS Signature, MEDLEXT.ATCCODE as ATC, REIT, 
                            MED as MedText, MTYPE as MedType, STYRKE as Strength, UNITNUMBER as PkSize, 
                            VOLUME as PkNum, PUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, True as Standing, '' as ContactID, 
                            SEPDATE as SepDate FROM MEDFASTE 
                            JOIN MEDLEXT ON MEDFASTE.MEDLNUMB = MEDLEXT.MEDLNUMB
                            " + Conditions + " ORDER BY ID, MEDLEXT.ATCCODE";
                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    // CareProviderID maps to the prescription owner, matching the column selected
                    // as Signature; the writer appears as CareProviderID instead.
                    Conditions = Conditions.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "P.OWNER_ID");
                    // The date window is turned into an "active at ToDate" test. A prescription
                    // counts if it started before the end of the ToDate day and has no separation
                    // time, or one after that moment. FromDate plays no part in this branch.
                    Conditions = Conditions.Replace("(DateField>=FromDate AND DateField<=ToDate)", "(PRES_INIT_TS<'" + ToDate.ToString("yyyy-MM-dd 23:59:59") + "') AND (PRES_SEP_TS IS NULL OR PRES_SEP_TS>'" + ToDate.ToString("yyyy-MM-dd 23:59:59") + "')");
                    cmdsql = @"select PAT_ID as PatientID, PRES_INIT_TS as xDate, P.WRITER_ID as CareProviderID, P.OWNER_ID as Signature, 
                            ATC_CODE as ATC, PRES_REIT as REIT, M.NAME as MedText, FORMAT as MedType, STR as Strength, MP_SIZE PkSize, Pack_count as PkNum,
                            PRES_POINT as RefCode, PRES_USAGE as DSSN, PRES_SHORTDOS as DSSNshort, PRES_SEP_TS as SepDate, '' as ContactID, Pres_active as Standing  
                            from PRESCRIPT P INNER JOIN MED_PACK MP ON P.PACK_ID = MP.PACK_ID 
                            INNER JOIN MED M ON MP.MED_ID = M.MED_ID " + Conditions + " ORDER BY PAT_ID, ATC_CODE";
                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);

                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    // Same token removal as in the SystemX branch, so only the optional patient
                    // condition reaches the query.
                    Conditions = Conditions.Replace("(DateField>=FromDate AND DateField<=ToDate) AND ", "").Replace("WHERE (DateField>=FromDate AND DateField<=ToDate)", "");
                    Conditions = Conditions.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    // SepDate is selected as a typed NULL, so the SepDate check in the final loop
                    // never formats a value for this system.
                    cmdsql = @"SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, ATCNR as ATC, REIT, MEDIKAMENT as MedText, TYPE as MedType, STYRKE as Strength, ANTALL PkSize, 
                            ANTPK PkNum, REFPUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, FASTMED as Standing, '' as ContactID, CAST(NULL as Date) as SepDate FROM Tbl00092 " + Conditions + " ORDER BY PASIENTID, ATC";

                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    // In this branch CareProviderID maps to the signature column, while the
                    // selected CareProviderID alias comes from usersign.
                    Conditions = Conditions.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    // Uses the same text date literals as Infodoc, applied to startdate.
                    Conditions = Conditions.Replace("DateField", "startdate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Standing comes back empty here; the final loop sets it to "True" for this
                    // system.
                    cmdsql = @"SELECT patientId as PatientID, startdate as xDate, usersign as CareProviderID, signature AS Signature, atcCode as ATC, '' as REIT, medName as MedText, type as MedType, strength as Strength, number as PkSize, 
                            '' as PkNum, '' as RefCode, ddd as DSSN, '' as DSSNshort, '' as Standing, contactId as ContactID, CAST(NULL as Date) as SepDate FROM CurrentMed " + Conditions + " ORDER BY patientId, atcCode";

                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                    {
                        connOleDb.Open();
                    }
                    Conditions = Conditions.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    Conditions = Conditions.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");
                    // The query already has WHERE Kode='22200', so the clause's WHERE is turned
                    // into AND. Extra placeholder columns (PkID, FormGroup, Status, FNR, Gender)
                    // are selected so that the cloned table has every column the copy code below
                    // writes.
                    cmdsql = @"SELECT PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, [USER_ID] as Signature, Tekst as MedText, 
                    '       ' as ATC, '' as REIT, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, 
                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate    
                    FROM Journal WHERE Kode='22200' " + Conditions.Replace("WHERE", "AND") + " ORDER BY PID, Dato";;
                    // These journal rows hold only free text in MedText. The loop below turns them
                    // into one row per recognised medication word.
                    DIPSdataTable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);

                    //Split the text into words and find the medication each word names
                    Dictionary<string, string> ATCDictionary = StringManipulation.BuildATCdictionary();
                    // The dictionary and array are built once and reused for every word in both
                    // passes below.
                    string[] DictionaryArray = StringManipulation.BuildATCodeArray();
                    // Clone copies the column schema but no rows, so newDataTable can accept rows
                    // shaped like both this query and the Health query below.
                    DataTable newDataTable = DIPSdataTable.Clone();

                    foreach (DataRow row in DIPSdataTable.Rows)
                    {
                        if (row["MedText"] != DBNull.Value)
                        {
                            string RxField = row["MedText"].ToString();
                            // Texts that start with "Resept" (case-sensitive) are skipped whole.
                            if (!RxField.StartsWith("Resept"))
                            {
                                // Splitting on single spaces with RemoveEmptyEntries drops runs of
                                // spaces. Punctuation stays attached to words, so "Paracet," is
                                // looked up including the comma.
                                string[] medstring = RxField.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                for (int i = 0; i < medstring.Length; i++)
                                {
                                    // A failure on one word is swallowed, so the remaining words
                                    // and rows are still processed.
                                    try
                                    {
                                        string ATCcode = "";
                                        // The FEST dictionary lookup is tried first. The
                                        // name-array lookup is used only when it returns a blank
                                        // result, and a word is kept only if one of the two yields
                                        // a non-empty code.
                                        ATCcode = StringManipulation.GetATCcodeFromFEST(medstring[i], ATCDictionary);
                                        if (ATCcode.Trim() == "")
                                            ATCcode = StringManipulation.GetATCcodeFromMedicationName(medstring[i], DictionaryArray);
                                        if (ATCcode != "")
                                        {
                                            bool Keep = true;
                                            // "duraphat" is kept only in context: the previous
                                            // word starts with "resept" or the next starts with
                                            // "tann". At the first or last word, the out-of-range
                                            // index throws into the empty catch, so Keep stays
                                            // false unless the other side matches.
                                            if (medstring[i].ToLower() == "duraphat")
                                            {
                                                Keep = false;
                                                try
                                                {
                                                    if (medstring[i - 1].ToLower().StartsWith("resept"))
                                                        Keep = true;
                                                }
                                                catch (Exception)
                                                { }
                                                try
                                                {
                                                    if (medstring[i + 1].ToLower().StartsWith("tann"))
                                                        Keep = true;
                                                }
                                                catch (Exception)
                                                { }
                                            }
                                            if (Keep)
                                            {
                                                // Each kept word becomes its own row, copying the
                                                // source row's patient, date and signature. The text
                                                // is replaced by the single word and the looked-up
                                                // ATC code, so one journal entry can yield several
                                                // rows.
                                                DataRow newRow = newDataTable.NewRow();
                                                if (row["PatientID"] != DBNull.Value) newRow["PatientID"] = row["PatientID"].ToString().Trim();

                                                if (row["xDate"] != DBNull.Value) newRow["xDate"] = row["xDate"];
                                                newRow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                                                newRow["Signature"] = row["Signature"].ToString().Trim();
                                                newRow["ATC"] = ATCcode;
                                                newRow["MedText"] = medstring[i];

                                                newRow["ContactID"] = row["ContactID"];
                                                newRow["REIT"] = row["REIT"];
                                                newRow["MedType"] = row["MedType"];
                                                newRow["Strength"] = row["Strength"];
                                                // PkID, FormGroup, Status, FNR and Gender exist only
                                                // because the Opus query selected them as
                                                // placeholders. They are not among the columns of
                                                // the final table.
                                                newRow["PkID"] = row["PkID"];
                                                newRow["PkSize"] = row["PkSize"];
                                                newRow["PkNum"] = row["PkNum"];
                                                newRow["RefCode"] = row["RefCode"];
                                                newRow["DSSN"] = row["DSSN"];
                                                newRow["DSSNshort"] = row["DSSNshort"];
                                                newRow["Standing"] = row["Standing"];
                                                newRow["ContactID"] = row["ContactID"];
                                                newRow["FormGroup"] = row["FormGroup"];
                                                newRow["Status"] = row["Status"];
                                                newRow["FNR"] = row["FNR"];
                                                newRow["Gender"] = row["Gender"];
                                                newRow["SepDate"] = row["SepDate"];
                                                newDataTable.Rows.Add(newRow);
                                            }
                                        }
                                    }
                                    catch (Exception)
                                    {

                                    }
                                }
                            }
                        }
                    }
                    // A second pass reads the Health tables, so the tokens are renamed again. PID
                    // becomes Patient_ID and Dato becomes RegDate, leaving the same patient and
                    // date filters.
                    Conditions = Conditions.Replace("PID", "Patient_ID").Replace("Dato", "RegDate");
                    // The inner query applies the filters and keeps the highest HealthID per
                    // patient, so only one Health record per patient is read. The medication
                    // tables are LEFT joined, so a record without medications still yields its
                    // Notes. The outer filter gets Health.Patient_ID to avoid an ambiguous column.
                    cmdsql = @"SELECT DISTINCT Health.Patient_ID as PatientID, [USER_ID] as CareProviderID, [USER_ID] as Signature, RegDate as xDate, MedicamentName, UseOfMedication, Health.Notes, '' as MedText,  
                    '       ' as ATC, '' as REIT, '' as MedText, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, 
                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate, null as PropNB     
                    FROM Health
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID FROM Health 
                        " + Conditions + @" GROUP BY Patient_ID) Health2 ON Health2.HealthID=Health.HealthID
                    Left join UseOfMedicament on Health.HealthID=UseOfMedicament.Health_ID
                    left join Medicament on UseOfMedicament.Medicament_ID=Medicament.MedicamentID 
                    " + Conditions.Replace("Patient_ID", "Health.Patient_ID") + " ORDER BY Health.Patient_ID, RegDate";
                    // The result has the same placeholder columns as the journal query, so its
                    // rows can be copied into newDataTable with the same field list.
                    DataTable temptable = OleDBRelated.GetOleDbData(cmdsql, connOleDb);

                    // Each listed text column is scanned on its own. A DBNull value is skipped, so
                    // a null column adds no rows.
                    string[] TextStringArray = new string[] { "MedicamentName", "UseOfMedication", "PropNB", "Notes" };
                    foreach (DataRow row in temptable.Rows)
                    {
                        for (int k = 0; k < TextStringArray.Length;k++ )
                        {
                            if (row[TextStringArray[k]] != DBNull.Value)
                            {
                                string RxField = row[TextStringArray[k]].ToString();
                                string[] medstring = RxField.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                for (int i = 0; i < medstring.Length; i++)
                                {
                                    try
                                    {
                                        string ATCcode = "";
                                        ATCcode = StringManipulation.GetATCcodeFromFEST(medstring[i], ATCDictionary);
                                        if (ATCcode.Trim() == "")
                                            ATCcode = StringManipulation.GetATCcodeFromMedicationName(medstring[i], DictionaryArray);
                                        // Unlike the journal pass, there is no "Resept" or
                                        // "duraphat" filtering here; any word with a found ATC
                                        // code becomes a row.
                                        if (ATCcode != "")
                                        {
                                            DataRow newRow = newDataTable.NewRow();
                                            if (row["PatientID"] != DBNull.Value) newRow["PatientID"] = row["PatientID"].ToString().Trim();

                                            if (row["xDate"] != DBNull.Value) newRow["xDate"] = row["xDate"];
                                            newRow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                                            newRow["Signature"] = row["Signature"].ToString().Trim();
                                            newRow["ATC"] = ATCcode;
                                            newRow["MedText"] = medstring[i];

                                            newRow["ContactID"] = row["ContactID"];
                                            newRow["REIT"] = row["REIT"];
                                            newRow["MedType"] = row["MedType"];
                                            newRow["Strength"] = row["Strength"];
                                            newRow["PkID"] = row["PkID"];
                                            newRow["PkSize"] = row["PkSize"];
                                            newRow["PkNum"] = row["PkNum"];
                                            newRow["RefCode"] = row["RefCode"];
                                            newRow["DSSN"] = row["DSSN"];
                                            newRow["DSSNshort"] = row["DSSNshort"];
                                            newRow["Standing"] = row["Standing"];
                                            newRow["ContactID"] = row["ContactID"];
                                            newRow["FormGroup"] = row["FormGroup"];
                                            newRow["Status"] = row["Status"];
                                            newRow["FNR"] = row["FNR"];
                                            newRow["Gender"] = row["Gender"];
                                            newRow["SepDate"] = row["SepDate"];
                                            newDataTable.Rows.Add(newRow);
                                        }
                                    }
                                    catch (Exception)
                                    {

                                    }
                                }
                            }
                        }
                    }
                    // From here the Opus rows, journal matches followed by Health matches, go
                    // through the same final copy as every other system.
                    DIPSdataTable = newDataTable;
                }
                // Maps the raw rows into the result table, trimming text values. ToString on
                // DBNull gives an empty string, so missing text fields become "" rather than null.
                foreach (DataRow row in DIPSdataTable.Rows)
                {
                    DataRow HIKTTrow = tbl.NewRow();
                    if (row["PatientID"] != DBNull.Value) HIKTTrow["PatientID"] = row["PatientID"].ToString().Trim();

                    if (row["xDate"] != DBNull.Value)
                    {
                        // The cast assumes the provider returns xDate as DateTime; any other type
                        // throws InvalidCastException, which propagates to the caller. A DBNull
                        // date leaves Date null.
                        DateTime tmpDate = (DateTime)row["xDate"];
                        HIKTTrow["Date"] = tmpDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                    HIKTTrow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                    HIKTTrow["Signature"] = row["Signature"].ToString().Trim();
                    HIKTTrow["ATC"] = row["ATC"].ToString().Trim();
                    HIKTTrow["REIT"] = row["REIT"].ToString().Trim();
                    HIKTTrow["MedText"] = row["MedText"].ToString().Trim();
                    HIKTTrow["Strength"] = row["Strength"].ToString().Trim();
                    HIKTTrow["PkSize"] = row["PkSize"].ToString().Trim();
                    HIKTTrow["PkNum"] = row["PkNum"].ToString().Trim();
                    HIKTTrow["RefCode"] = row["RefCode"].ToString().Trim();
                    HIKTTrow["DSSN"] = row["DSSN"].ToString().Trim();
                    HIKTTrow["DSSNshort"] = row["DSSNshort"].ToString().Trim();
                    // The WinMed3 query returns an empty Standing, and every row it reads comes
                    // from its CurrentMed table, so each is marked "True" here.
                    if (EPRsystem == EPRtypes.WinMed3)
                    {
                        HIKTTrow["Standing"] = "True";
                    }
                    else
                    {
                        HIKTTrow["Standing"] = row["Standing"].ToString().Trim();
                    }
                    HIKTTrow["ContactID"] = row["ContactID"].ToString().Trim();
                    // SepDate stays null when the source has none. This is always the case for
                    // systems that select a NULL SepDate.
                    if (row["SepDate"] != DBNull.Value)
                    {
                        DateTime tmpDate = (DateTime)row["SepDate"];
                        HIKTTrow["SepDate"] = tmpDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                    tbl.Rows.Add(HIKTTrow);
                }
                // The same DataSet instance that was passed in is returned, now holding the added
                // table.
                return EPRtables;
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}

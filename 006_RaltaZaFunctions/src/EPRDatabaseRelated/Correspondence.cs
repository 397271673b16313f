/*
 * Reads correspondence records from one of several patient record databases and copies them into a
 * named table that it adds to a DataSet supplied by the caller. Each public method builds a WHERE
 * clause out of placeholder words. For the systems it supports, it rewrites those words into that
 * system's column names and date-literal syntax, runs the query through
 * Utilities.OleDBRelated.GetOleDbData, and then copies each result row into string columns. Result
 * rows must carry fixed aliases such as PatientID, xDate, CareProviderID and Signature, because
 * the copy loops read them by those names. Branches that only open a connection leave the
 * intermediate table empty, so the added table then has its columns but no rows. The same DataSet
 * is returned, so several calls can add their differently named tables to one DataSet.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using RaltaZa.Enumerations;
using System.Net.NetworkInformation;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class Correspondence
    {
        


        /// <summary>
        /// Adds a CorrespondenceLog table and fills it from the correspondence log of the chosen
        /// system; this is the only method here with a query for all five systems (Infodoc,
        /// SystemX, Vision, Winmed2, WinMed3). PatientID and CareProviderID are not plain values
        /// but SQL conditions that use those words as column placeholders, for example
        /// "PatientID='17'". An empty string adds no condition. Returns the same DataSet that was
        /// passed in.
        /// </summary>
        public static DataSet GetCorrespondenceLog(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate,
            DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // This is a template clause. DateField, FromDate and ToDate are words that each branch
            // later swaps, via String.Replace, for a column expression and quoted date literals.
            // Replace changes every occurrence in the whole clause, including any inside the
            // caller's conditions.
            string sql = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
            // The caller's condition is wrapped in parentheses so that an OR inside it stays
            // grouped on its own. Trace for Infodoc: "PatientID='17'" becomes " AND
            // (PatientID='17')", and the later PatientID replace turns it into " AND
            // (IDSYS.JOUKART.RegKontaktID='17')".
            if (PatientID != "") sql += " AND (" + PatientID + ")";
            if (CareProviderID != "") sql += " AND (" + CareProviderID + ")";

            try
            {

                DataTable tblTables = new DataTable();
                // Tables.Add(name) creates the table and returns it. The name must not already
                // exist in EPRtables, so calling this method twice on one DataSet throws a
                // DuplicateNameException before any query runs, and the catch below rethrows it.
                tblTables = EPRtables.Tables.Add("CorrespondenceLog");
                DataColumnCollection col = tblTables.Columns;
                // Every output column is a string, so dates and IDs reach the caller as formatted
                // text whatever their database types are.
                col.AddRange(new DataColumn[] {
                          new DataColumn("Date",typeof(string)),
                          new DataColumn("PatientID",typeof(string)),
                          new DataColumn("CareProviderID",typeof(string)),
                          new DataColumn("Signature",typeof(string)),
                          new DataColumn("CorrText",typeof(string)),
                          new DataColumn("CorrType",typeof(string)),
                          new DataColumn("ContactID",typeof(string)),
                          new DataColumn("CorrID",typeof(string))
                                          });

                string sSql = "";
                DataTable tblData = new DataTable();
                // This is the operator table handed to OperatorIDtoInit in the copy loop. Only the
                // SystemX and Vision branches fill it; every other branch leaves it as an empty
                // table with no columns.
                DataTable tblOperator = new DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // For Infodoc, CONVERT with style 112 renders the timestamp as yyyymmdd, and
                    // the outer CONVERT turns that back into a datetime at midnight. Both the date
                    // filter and the returned xDate therefore work at whole-day precision, and the
                    // Date column ends in 00:00:00.
                    sql = sql.Replace("DateField", "CONVERT(datetime,CONVERT(varchar,IDSYS.JouHend.HendDatetm,112),0)");
                    // FromDate becomes 'yyyyMMdd'. ToDate gets ' 23:59:59' appended, so records
                    // dated on the last day of the range still fall inside it.
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    sql = sql.Replace("PatientID", "IDSYS.JOUKART.RegKontaktID");
                    sql = sql.Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // Each correspondence row is joined to its journal note, visit and record, and
                    // then to the system events linked to the note. The minEvent subquery keeps,
                    // for each note, only the smallest SysEventID among events with SysEventType
                    // 64, so the session user of that event supplies Signature and CareProviderID.
                    // ContactType is a LEFT join, so notes without a contact type still appear,
                    // with a null ContactID that the copy loop leaves unset.
                    sSql = @"Select IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.SysUserID AS CareProviderID, 
                    CONVERT(datetime,CONVERT(varchar,IDSYS.JouHend.HendDatetm,112),0) AS xDate, ContactType.JouNotatId AS ContactID, 
                    IDSYS.JouCorrespondence.JouCorrespondenceID as CorrID, IDSYS.JouCorrespondence.RecipientAdr as CorrText, IDSYS.JouCorrespondence.Reason, IDSYS.JouCorrespondence.Status as CorrType,
                    IDSYS.JouCorrespondence.Title
                    FROM IDSYS.JouCorrespondence INNER JOIN
                    IDSYS.JOUNOTAT on IDSYS.JOUNOTAT.JouNotatID = IDSYS.JouCorrespondence.JouNotat_Id
                    INNER JOIN IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID
                    INNER JOIN IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id=IDSYS.JOUKART.JourID 
                    INNER JOIN IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id
                    INNER JOIN IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN 
                    ( 
                        SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN 
                        IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                        IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                        IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                        WHERE SysEventType = 64 
                        GROUP BY IDSYS.JouNotat.JouNotatId 
                    ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId
                    INNER JOIN IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id=IDSYS.SYSSESSION.SysSessionId
                    INNER JOIN IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id=IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN 
                    ( 
                        SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN 
                        IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN 
                        IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id 
                    ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + sql + " AND SysEventType=64";

                    // GetOleDbData returns a DataTable whose columns carry the aliases selected
                    // above; the copy loop reads it by those aliases.
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);

                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    // For SystemX, this loads USERID/INIT pairs from BRUKERE as the operator table
                    // that the copy loop uses to turn IDs into initials.
                    sSql = "Select USERID, INIT FROM BRUKERE";
                    tblOperator = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);

                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // The first SystemX query reads REFERRAL with DATO as the date column. Its
                    // bounds are 'yyyy-MM-dd' with no time part.
                    sql = sql.Replace("DateField", "DATO");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("PatientID", "ID");
                    sql = sql.Replace("CareProviderID", "INIT");
                    // The CASTs limit the template name, recipient name and recipient title to 100
                    // characters each, and || joins name and title with ', '. ContactID and CorrID
                    // are empty strings so that this query's columns match the second query and
                    // both sets of rows can share one table.
                    sSql = @"SELECT ID as PatientID,
                    INIT as Signature,
                    USERID as CareProviderID,
                    cast(TEMPLNAME as varchar(100)) as corrType,
                    cast(SPNAME as varchar(100)) || ', ' || cast(SPTITLE as varchar(100)) as CorrText,
                    DATO as xDate,
                    '' as ContactID,
                    '' as CorrID                    
                    FROM REFERRAL " + sql;
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);

                    // The clause, already rewritten for REFERRAL, is reused for PRTFORMS. DATO
                    // becomes PRTDATE, and INIT becomes b.INIT so that the care-provider condition
                    // points at the joined BRUKERE table.
                    sql = sql.Replace("DATO", "PRTDATE");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("INIT", "b.INIT");
                    // Printed forms are joined to BRUKERE on PFDOC_ID = USERID to fetch the
                    // initials of the linked user as Signature.
                    sSql = @"SELECT a.ID as PatientID, 
                    b.INIT as Signature, 
                    a.USERID as CareProviderID, 
                    a.PRTDATE as xDate, cast(a.TYPENAVN as varchar(100)) as corrType, 
                    cast(a.NAVN as varchar(100)) as CorrText, 
                    '' as ContactID,
                    '' as CorrID                    
                    FROM PRTFORMS a 
                    INNER JOIN BRUKERE b ON a.PFDOC_ID=b.USERID " + sql;

                    // The printed-form rows are appended to tblData so that the copy loop below
                    // handles referrals and printed forms together. NewRow takes tblData's schema
                    // from the first query, and DBNull fields are simply left unset on the new
                    // row.
                    DataTable tblDataPRT = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                    foreach (DataRow row in tblDataPRT.Rows)
                    {
                        DataRow tblRow = tblData.NewRow();
                        if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"];
                        if (row["xDate"] != DBNull.Value) tblRow["xDate"] = row["xDate"];
                        if (row["CareProviderID"] != DBNull.Value) tblRow["CareProviderID"] = row["CareProviderID"];
                        if (row["Signature"] != DBNull.Value) tblRow["Signature"] = row["Signature"];
                        if (row["CorrText"] != DBNull.Value) tblRow["CorrText"] = row["CorrText"].ToString().Trim();
                        if (row["CorrType"] != DBNull.Value) tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                        if (row["CorrID"] != DBNull.Value) tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                        if (row["ContactID"] != DBNull.Value) tblRow["ContactID"] = row["ContactID"].ToString().Trim();
                        tblData.Rows.Add(tblRow);
                    }
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    // For Vision, user IDs and initials from SYS_USER form the operator table.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sSql = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    tblOperator = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);

                    // For Vision, the date column is the log timestamp S.SL_TS. The care-provider
                    // condition filters on OWNER_ID, which the query also returns as Signature,
                    // while WRITER_ID becomes CareProviderID.
                    sql = sql.Replace("DateField", "S.SL_TS");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    sql = sql.Replace("PatientID", "S.PAT_ID");
                    sql = sql.Replace("CareProviderID", "S.OWNER_ID");
                    // Each scheme-log entry is joined to its scheme for the name, which becomes
                    // CorrText, and to the scheme type for CorrType. Results are ordered by
                    // patient and then by time.
                    sSql = @"SELECT S.PAT_ID as PatientID, S.SL_TS as xDate, S.WRITER_ID as CareProviderID, S.OWNER_ID as Signature, 
                                T.QBESCHEME_TYPE as CorrType, Q.QBESC_NAME as CorrText, S.CONTACT_ID as ContactID, S.SL_ID as CorrID  
                                FROM SCHEMELOGG S 
                                INNER JOIN QBESCHEME Q ON S.QBESC_ID = Q.QBESC_ID 
                                INNER JOIN QBESCHEME_TYPE T ON T.QBEST_ID = Q.QBEST_ID " + sql + @" ORDER BY S.Pat_ID, S.SL_TS";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sql = sql.Replace("DateField", "DATO");
                    // Winmed2 date literals put braces around MM/dd/yyyy, formatted with
                    // InvariantCulture so that the '/' separator and the month-first order do not
                    // follow the machine's regional settings. The upper bound carries no time
                    // part.
                    sql = sql.Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("PatientID", "PASIENTID");
                    sql = sql.Replace("CareProviderID", "SIGNATUR");
                    // TBL00070 supplies both CareProviderID and Signature from the same SIGNATUR
                    // column. ContactID is an empty string to keep the alias set the copy loop
                    // expects.
                    sSql = @"SELECT PasientId as PatientID, Dato as xDate, Signatur as CareProviderID, Signatur as Signature, Tekst as CorrText, Type as CorrType, KORSPID as CorrID, 
                                '' as ContactID FROM TBL00070 " + sql + " ORDER BY PASIENTID, DATO";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // For WinMed3, the date column is the bracketed [Date]. The bounds are
                    // 'yyyyMMdd', and ToDate is extended to 23:59:59 as in the Infodoc and Vision
                    // branches.
                    sql = sql.Replace("DateField", "[Date]");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    sql = sql.Replace("PatientID", "PatientId");
                    sql = sql.Replace("CareProviderID", "Signature");
                    // Destination and Reciever are joined with + and ', ' to form CorrText, and
                    // CorrID is empty. The alias is PatientId, but row["PatientID"] in the loop
                    // still finds it, because DataTable column lookup falls back to a
                    // case-insensitive match.
                    sSql = @"SELECT PatientId as PatientId, [Date] as xDate, usersign as CareProviderID, Signature as Signature, Destination +', ' + Reciever as CorrText, Type as CorrType, '' as CorrID, 
                                ContactId as ContactID FROM Referral " + sql + " ORDER BY PatientId, [Date]";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }

                // Copies every fetched row into the output table. Values are converted to strings
                // and trimmed, DBNull fields stay null, and CareProviderID and Signature go
                // through OperatorIDtoInit with tblOperator, which is empty for Infodoc, Winmed2
                // and WinMed3.
                foreach (DataRow row in tblData.Rows)
                {
                    DataRow tblRow = tblTables.NewRow();
                    if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"].ToString().Trim();
                    if (row["xDate"] != DBNull.Value)
                    {
                        // A non-null xDate must come back as a DateTime for this cast. It is
                        // written as yyyyMMdd HH:mm:ss, which is eight date digits, a space and a
                        // 24-hour time, so the strings sort in time order.
                        DateTime dt = (DateTime)row["xDate"];
                        tblRow["Date"] = dt.ToString("yyyyMMdd HH:mm:ss");
                    }
                    if (row["CareProviderID"] != DBNull.Value)  tblRow["CareProviderID"] = StringManipulation.OperatorIDtoInit(row["CareProviderID"].ToString().Trim(), tblOperator);
                    if (row["Signature"] != DBNull.Value) tblRow["Signature"] = StringManipulation.OperatorIDtoInit(row["Signature"].ToString().Trim(), tblOperator);
                    if (row["CorrText"] != DBNull.Value) tblRow["CorrText"] = row["CorrText"].ToString().Trim();
                    if (row["CorrType"] != DBNull.Value) tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                    if (row["CorrID"] != DBNull.Value) tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                    if (row["ContactID"] != DBNull.Value) tblRow["ContactID"] = row["ContactID"].ToString().Trim();

                    tblTables.Rows.Add(tblRow);
                }

                // Returns the caller's DataSet, which now holds the filled CorrespondenceLog
                // table.
                return EPRtables;

            }
            catch (Exception ex)
            {
                // throw; rethrows the original exception with its stack trace. The table added
                // above stays in EPRtables, possibly empty or partly filled.
                throw;
            }
        }

        /// <summary>
        /// Adds a CorrespondenceReferral table holding the section texts of each referral. Only the
        /// Winmed2 branch runs a query, so for every other system the table gets its columns and no
        /// rows.
        /// </summary>
        public static DataSet GetCorrespondenceReferral(EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            string sql = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
            if (PatientID != "") sql += " AND (" + PatientID + ")";
            if (CareProviderID != "") sql += " AND (" + CareProviderID + ")";

            try
            {

                DataTable tblTables = new DataTable();
                tblTables = EPRtables.Tables.Add("CorrespondenceReferral");
                DataColumnCollection col = tblTables.Columns;
                col.AddRange(new DataColumn[] {
                          new DataColumn("Date",typeof(string)),
                          new DataColumn("PatientID",typeof(string)),
                          new DataColumn("CareProviderID",typeof(string)),
                          new DataColumn("Signature",typeof(string)),
                          new DataColumn("CorrText",typeof(string)),
                          new DataColumn("CorrType",typeof(string)),
                          new DataColumn("CorrID",typeof(string)),
                          new DataColumn("Innledning",typeof(string)),
                          new DataColumn("Diagnose",typeof(string)),
                          new DataColumn("Utredning",typeof(string)),
                          new DataColumn("FamSos",typeof(string)),
                          new DataColumn("TidlSyk",typeof(string)),
                          new DataColumn("NatFunk",typeof(string)),
                          new DataColumn("Allergi",typeof(string)),
                          new DataColumn("Stimulant",typeof(string)),
                          new DataColumn("Aktuelt",typeof(string)),
                          new DataColumn("Medisiner",typeof(string)),
                          new DataColumn("Cave",typeof(string)),
                          new DataColumn("Fritekst",typeof(string)),
                          new DataColumn("Avslutt",typeof(string))
                                          });

                string sSql = "";
                DataTable tblData = new DataTable();
                DataTable tblOperator = new DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Infodoc, SystemX and WinMed3 only make sure their OLE DB connection is open;
                    // no query runs, and tblData stays empty.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    // Vision opens the ODBC connection here rather than the OLE DB one, and runs
                    // no query.
                    if (connOdbc.State.Equals(ConnectionState.Closed)) connOdbc.Open();
                    
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // Columns are qualified with the alias a because TBL00070 is joined to
                    // TBL00034, and the placeholders must point at the correspondence table's
                    // columns.
                    sql = sql.Replace("DateField", "a.DATO");
                    sql = sql.Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("PatientID", "a.PASIENTID");
                    sql = sql.Replace("CareProviderID", "a.SIGNATUR");
                    // Each correspondence row in TBL00070 is matched to its referral detail row in
                    // TBL00034 through KORSPID = ID. Because this is an inner join, entries
                    // without a detail row are left out.
                    sSql = @"SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, 
                                a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.INLEDNING as Innledning, b.DIAGNOSE as Diagnose, b.UTREDNING as Utredning, 
                                b.FAMSOS as FamSos, b.TDLSYK as TidlSyk, b.NATFUNK as NatFunk, b.ALLERGI as Allergi, b.STIMULANT as Stimulant, b.AKTUELT as Aktuelt,
                                b.MEDISINER as Medisiner, b.CAVE as Cave, b.FRITEKST as Fritekst, b.AVSLUTT as Avslutt 
                                FROM TBL00070 a INNER JOIN TBL00034 b ON a.KORSPID = b.ID " + sql + " ORDER BY a.PASIENTID, a.DATO";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }

                // Only PatientID is checked against DBNull here. xDate must be non-null for the
                // DateTime cast, while the other fields use ToString, which gives an empty string
                // for DBNull. IDs are copied as stored, with no initials lookup.
                foreach (DataRow row in tblData.Rows)
                {
                    DataRow tblRow = tblTables.NewRow();
                    if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"].ToString().Trim();
                    DateTime dt = (DateTime)row["xDate"];
                    tblRow["Date"] = dt.ToString("yyyyMMdd HH:mm:ss");
                    tblRow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                    tblRow["Signature"] = row["Signature"].ToString().Trim();
                    tblRow["CorrText"] = row["CorrText"].ToString().Trim();
                    tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                    tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                    tblRow["Innledning"] = row["Innledning"].ToString().Trim();
                    tblRow["Diagnose"] = row["Diagnose"].ToString().Trim();
                    tblRow["Utredning"] = row["Utredning"].ToString().Trim();
                    tblRow["FamSos"] = row["FamSos"].ToString().Trim();
                    tblRow["TidlSyk"] = row["TidlSyk"].ToString().Trim();
                    tblRow["NatFunk"] = row["NatFunk"].ToString().Trim();
                    tblRow["Allergi"] = row["Allergi"].ToString().Trim();
                    tblRow["Stimulant"] = row["Stimulant"].ToString().Trim();
                    tblRow["Aktuelt"] = row["Aktuelt"].ToString().Trim();
                    tblRow["Medisiner"] = row["Medisiner"].ToString().Trim();
                    tblRow["Cave"] = row["Cave"].ToString().Trim();
                    tblRow["Fritekst"] = row["Fritekst"].ToString().Trim();
                    tblRow["Avslutt"] = row["Avslutt"].ToString().Trim();
                    tblTables.Rows.Add(tblRow);
                }

                // Returns the caller's DataSet with the CorrespondenceReferral table added.
                return EPRtables;

            }
            catch (Exception ex)
            {
                // Rethrows unchanged; the added table stays in the DataSet.
                throw;
            }
        }

        /// <summary>
        /// Adds a CorrespondenceForm table of form fields. As with referrals, only Winmed2 queries
        /// data; every other system yields the columns with no rows.
        /// </summary>
        public static DataSet GetCorrespondenceForm(EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            string sql = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
            if (PatientID != "") sql += " AND (" + PatientID + ")";
            if (CareProviderID != "") sql += " AND (" + CareProviderID + ")";

            try
            {

                DataTable tblTables = new DataTable();
                tblTables = EPRtables.Tables.Add("CorrespondenceForm");
                DataColumnCollection col = tblTables.Columns;
                col.AddRange(new DataColumn[] {
                          new DataColumn("Date",typeof(string)),
                          new DataColumn("PatientID",typeof(string)),
                          new DataColumn("CareProviderID",typeof(string)),
                          new DataColumn("Signature",typeof(string)),
                          new DataColumn("CorrText",typeof(string)),
                          new DataColumn("CorrType",typeof(string)),
                          new DataColumn("CorrID",typeof(string)),
                          new DataColumn("Diagnose",typeof(string)),
                          new DataColumn("Aktuelt1",typeof(string)),
                          new DataColumn("Aktuelt2",typeof(string)),
                          new DataColumn("Tekst1",typeof(string)),
                          new DataColumn("Tekst2",typeof(string)),
                          new DataColumn("Tekst3",typeof(string)),
                          new DataColumn("Ferdig",typeof(string)),
                          new DataColumn("Diagnoser",typeof(string))
                                          });

                string sSql = "";
                DataTable tblData = new DataTable();
                DataTable tblOperator = new DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // For every system except Winmed2, this method only ensures the connection is
                    // open; Vision uses connOdbc.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOdbc.State.Equals(ConnectionState.Closed)) connOdbc.Open();

                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sql = sql.Replace("DateField", "a.DATO");
                    sql = sql.Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("PatientID", "a.PASIENTID");
                    sql = sql.Replace("CareProviderID", "a.SIGNATUR");
                    // Form details come from TBL00084, matched on KORSPID = ID. Its
                    // AKTUELT/AKTUELT2 and TEKST/TEKST2/TEKST3 columns get numbered aliases so
                    // that they do not collide with TBL00070's TEKST, which is used for CorrText.
                    sSql = @"SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, 
                                a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.DIAGNOSE as Diagnose, b.AKTUELT as Aktuelt1,
                                b.AKTUELT2 as Aktuelt2, b.TEKST as Tekst1, b.TEKST2 as Tekst2, b.TEKST3 as Tekst3, b.FERDIG as Ferdig, b.DIAGNOSER as Diagnoser 
                                FROM TBL00070 a INNER JOIN TBL00084 b ON a.KORSPID = b.ID " + sql + " ORDER BY a.PASIENTID, a.DATO";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }

                // The same copy rules apply as in the referral loop: xDate must be non-null, other
                // DBNull values become empty strings, and IDs are kept as stored.
                foreach (DataRow row in tblData.Rows)
                {
                    DataRow tblRow = tblTables.NewRow();
                    if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"].ToString().Trim();
                    DateTime dt = (DateTime)row["xDate"];
                    tblRow["Date"] = dt.ToString("yyyyMMdd HH:mm:ss");
                    tblRow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                    tblRow["Signature"] = row["Signature"].ToString().Trim();
                    tblRow["CorrText"] = row["CorrText"].ToString().Trim();
                    tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                    tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                    tblRow["Diagnose"] = row["Diagnose"].ToString().Trim();
                    tblRow["Aktuelt1"] = row["Aktuelt1"].ToString().Trim();
                    tblRow["Aktuelt2"] = row["Aktuelt2"].ToString().Trim();
                    tblRow["Tekst1"] = row["Tekst1"].ToString().Trim();
                    tblRow["Tekst2"] = row["Tekst2"].ToString().Trim();
                    tblRow["Tekst3"] = row["Tekst3"].ToString().Trim();
                    tblRow["Ferdig"] = row["Ferdig"].ToString().Trim();
                    tblRow["Diagnoser"] = row["Diagnoser"].ToString().Trim();
                    tblTables.Rows.Add(tblRow);
                }

                // Returns the caller's DataSet with the CorrespondenceForm table added.
                return EPRtables;

            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Adds a CorrespondenceLetter table with each letter's heading, body text, contact and
        /// copy recipients. Vision, Winmed2 and WinMed3 query data; Infodoc and SystemX only open
        /// the connection and leave the table empty.
        /// </summary>
        public static DataSet GetCorrespondenceLetter(EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            string sql = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
            if (PatientID != "") sql += " AND (" + PatientID + ")";
            if (CareProviderID != "") sql += " AND (" + CareProviderID + ")";

            try
            {

                DataTable tblTables = new DataTable();
                tblTables = EPRtables.Tables.Add("CorrespondenceLetter");
                DataColumnCollection col = tblTables.Columns;
                col.AddRange(new DataColumn[] {
                          new DataColumn("Date",typeof(string)),
                          new DataColumn("PatientID",typeof(string)),
                          new DataColumn("CareProviderID",typeof(string)),
                          new DataColumn("Signature",typeof(string)),
                          new DataColumn("CorrText",typeof(string)),
                          new DataColumn("CorrType",typeof(string)),
                          new DataColumn("CorrID",typeof(string)),
                          new DataColumn("Heading",typeof(string)),
                          new DataColumn("Text",typeof(string)),
                          new DataColumn("ContactID",typeof(string)),
                          new DataColumn("CopyTo",typeof(string))
                                          });

                string sSql = "";
                DataTable tblData = new DataTable();
                DataTable tblOperator = new DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                   
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    // Vision reads letters through the OLE DB connection and first loads SYS_USER
                    // as the operator table.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sSql = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    tblOperator = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);

                    // The date filter uses the letter's written timestamp, the patient condition
                    // uses the contact's PAT_ID, and the care-provider condition uses the letter's
                    // OWNER_ID.
                    sql = sql.Replace("DateField", "R.WRITTEN_TS");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    sql = sql.Replace("PatientID", "N.PAT_ID");
                    sql = sql.Replace("CareProviderID", "R.OWNER_ID");
                    // Each letter is joined to its contact, its partner links, the partner records
                    // and its type, so a letter with several partners yields one row per partner.
                    // The fixed CORRTYPE_ID list of 5 to 11 is appended after the generated
                    // clause, so only those types are kept.
                    sSql = @"SELECT N.PAT_ID as PatientID, R.WRITTEN_TS AS xDate, N.CONTACT_ID as ContactID, N.Writer_ID as CareProviderID, R.OWNER_ID as Signature,
                                   T.CORRTYPE_NAME as CorrType, C.COMMPART_NAME || ', ' || C.COMMPART_ATTENTION as CorrText, R.CORR_TXT as Text, 
                                   CORRTYPE_INCOMING as InBound, R.CORR_ID as CorrID, '' as Heading, '' as CopyTo  
                                   FROM CONTACT N 
                                   INNER JOIN CORRESPONDENCE R ON R.CONTACT_ID = N.CONTACT_ID 
                                   INNER JOIN CORR_PARTNER P ON R.CORR_ID=P.CORR_ID 
                                   INNER JOIN COMM_PARTNER C ON P.COMMPART_ID=C.COMMPART_ID 
                                   INNER JOIN CORR_TYPE T ON T.CORRTYPE_ID=R.CORRTYPE_ID " + sql + @" AND R.CORRTYPE_ID IN(5,6,7,8,9,10,11) ORDER BY N.Pat_ID, R.WRITTEN_TS";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sql = sql.Replace("DateField", "a.DATO");
                    sql = sql.Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("PatientID", "a.PASIENTID");
                    sql = sql.Replace("CareProviderID", "a.SIGNATUR");
                    // Winmed2 letters join TBL00070 to TBL00072 for the heading, body text and
                    // copy list. ContactID is blank.
                    sSql = @"SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, 
                                a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.HEADING as Heading, b.TEKST as Text,
                                b.KOPITIL as CopyTo, '' as ContactID  
                                FROM TBL00070 a INNER JOIN TBL00072 b ON a.KORSPID = b.ID " + sql + " ORDER BY a.PASIENTID, a.DATO";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    sql = sql.Replace("DateField", "[Date]");
                    sql = sql.Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'");
                    sql = sql.Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    sql = sql.Replace("PatientID", "patientId");
                    sql = sql.Replace("CareProviderID", "Signature");
                    // For WinMed3, "Destination, Reciever" serves as both CorrText and Heading,
                    // while Text, CorrID and CopyTo are empty strings.
                    sSql = @"SELECT patientId as PatientID, [Date] as xDate, Usersign as CareProviderID, Signature as Signature, Destination +', ' + Reciever as CorrText, Type as CorrType, Destination +', ' + Reciever as Heading, 
                                '' as CorrID, '' as Text, ContactId as ContactID, ''  as CopyTo FROM Referral " + sql + " ORDER BY PatientId, [Date]";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }

                foreach (DataRow row in tblData.Rows)
                {
                    DataRow tblRow = tblTables.NewRow();
                    if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"].ToString().Trim();
                    // A null xDate makes this cast throw, and the exception leaves through the
                    // catch below.
                    DateTime dt = (DateTime)row["xDate"];
                    tblRow["Date"] = dt.ToString("yyyyMMdd HH:mm:ss");
                    // IDs go through OperatorIDtoInit. For Winmed2 and WinMed3, tblOperator is an
                    // empty table with no columns, and a DBNull ID arrives as an empty string.
                    tblRow["CareProviderID"] = StringManipulation.OperatorIDtoInit(row["CareProviderID"].ToString().Trim(),tblOperator);
                    tblRow["Signature"] = StringManipulation.OperatorIDtoInit(row["Signature"].ToString().Trim(), tblOperator);
                    // CorrText is copied as is, without trimming, so a DBNull value stays null.
                    tblRow["CorrText"] = row["CorrText"];
                    tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                    tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                    tblRow["Heading"] = row["Heading"].ToString().Trim();
                    // Strips RTF-style markup from the body. It removes three things: a brace
                    // group that starts with a backslash and holds no nested braces, any remaining
                    // lone brace, and backslash control words with an optional signed number and
                    // one trailing space. Trace: "\b Hello\b0 " loses "\b " and "\b0 ", leaving
                    // "Hello". Unlike the other fields, the result is not trimmed.
                    tblRow["Text"] = System.Text.RegularExpressions.Regex.Replace(row["Text"].ToString(), @"\{\*?\\[^{}]+}|[{}]|\\\n?[A-Za-z]+\n?(?:-?\d+)?[ ]?", "");

                    tblRow["CopyTo"] = row["CopyTo"].ToString().Trim();
                    tblRow["ContactID"] = row["ContactID"].ToString().Trim();
                    tblTables.Rows.Add(tblRow);
                }

                // Returns the caller's DataSet with the CorrespondenceLetter table added.
                return EPRtables;

            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Adds a CorrespondenceInbound table. Unlike the other methods, it takes no Argument
        /// parameter. Only Winmed2 runs a query, reading the same TBL00070/TBL00072 pair as the
        /// Winmed2 letter branch but exposing Tekst and KopiTil columns.
        /// </summary>
        public static DataSet GetCorrespondenceInbound(EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            string sql = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
            if (PatientID != "") sql += " AND (" + PatientID + ")";
            if (CareProviderID != "") sql += " AND (" + CareProviderID + ")";

            try
            {

                DataTable tblTables = new DataTable();
                tblTables = EPRtables.Tables.Add("CorrespondenceInbound");
                DataColumnCollection col = tblTables.Columns;
                col.AddRange(new DataColumn[] {
                          new DataColumn("Date",typeof(string)),
                          new DataColumn("PatientID",typeof(string)),
                          new DataColumn("CareProviderID",typeof(string)),
                          new DataColumn("Signature",typeof(string)),
                          new DataColumn("CorrText",typeof(string)),
                          new DataColumn("CorrType",typeof(string)),
                          new DataColumn("CorrID",typeof(string)),
                          new DataColumn("Heading",typeof(string)),
                          new DataColumn("Tekst",typeof(string)),
                          new DataColumn("KopiTil",typeof(string))
                                          });

                string sSql = "";
                DataTable tblData = new DataTable();
                DataTable tblOperator = new DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOdbc.State.Equals(ConnectionState.Closed)) connOdbc.Open();

                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // The placeholders here map to unqualified names (DATO, PASIENTID, SIGNATUR),
                    // so the database resolves them against both joined tables.
                    sql = sql.Replace("DateField", "DATO");
                    sql = sql.Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sql = sql.Replace("PatientID", "PASIENTID");
                    sql = sql.Replace("CareProviderID", "SIGNATUR");
                    // Every correspondence row is matched to its TBL00072 row on KORSPID = ID, and
                    // the results are ordered by patient and date.
                    sSql = @"SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, 
                                a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.HEADING as Heading, b.TEKST as Tekst,
                                b.KOPITIL as KopiTil 
                                FROM TBL00070 a INNER JOIN TBL00072 b ON a.KORSPID = b.ID " + sql + " ORDER BY PASIENTID, DATO";
                    tblData = Utilities.OleDBRelated.GetOleDbData(sSql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }

                // The same copy rules apply as in the referral loop: xDate must be non-null, other
                // DBNull values become empty strings, and IDs are kept as stored.
                foreach (DataRow row in tblData.Rows)
                {
                    DataRow tblRow = tblTables.NewRow();
                    if (row["PatientID"] != DBNull.Value) tblRow["PatientID"] = row["PatientID"].ToString().Trim();
                    DateTime dt = (DateTime)row["xDate"];
                    tblRow["Date"] = dt.ToString("yyyyMMdd HH:mm:ss");
                    tblRow["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                    tblRow["Signature"] = row["Signature"].ToString().Trim();
                    tblRow["CorrText"] = row["CorrText"].ToString().Trim();
                    tblRow["CorrType"] = row["CorrType"].ToString().Trim();
                    tblRow["CorrID"] = row["CorrID"].ToString().Trim();
                    tblRow["Heading"] = row["Heading"].ToString().Trim();
                    tblRow["Tekst"] = row["Tekst"].ToString().Trim();
                    tblRow["KopiTil"] = row["KopiTil"].ToString().Trim();
                    tblTables.Rows.Add(tblRow);
                }

                // Returns the caller's DataSet with the CorrespondenceInbound table added.
                return EPRtables;

            }
            catch (Exception ex)
            {
                // Rethrows unchanged; the added table stays in EPRtables even when the query
                // fails.
                throw;
            }
        }

    }
}

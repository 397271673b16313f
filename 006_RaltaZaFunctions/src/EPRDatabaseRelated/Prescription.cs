/*
 * Builds a "Prescription" table inside the caller's DataSet from whichever patient record back end
 * EPRsystem selects. A shared WHERE template holds placeholder words (DateField, FromDate, ToDate,
 * PatientID, CareProviderID). Each branch rewrites those words with string replacement into its
 * own column names and date literal format, then runs a SELECT that aliases the source columns to
 * one common set of names such as xDate, ATC and MedText. For Vision and Winmed2 the requested
 * date range can be served by the OLE DB tables, by FMNorway, or split between them, depending on
 * a start date FMNorway reports. Opus journal text is broken into one row per recognised medicine
 * word. A final loop copies every intermediate row into the string-typed output table, trimming
 * values and formatting the date.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Globalization;
using System.Collections.Generic;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;
using RaltaZa.Functions;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class Prescription
    {
        /// <summary>
        /// PatientID and CareProviderID are condition text, not plain values. A non-empty one is
        /// wrapped in parentheses and ANDed onto the filter. The word PatientID or CareProviderID
        /// inside it is then renamed to the system's column, so "PatientID = '42'" ends up as
        /// "(PASIENTID = '42')" for Winmed2. An empty string adds no condition. The DataSet passed
        /// in is the one returned, and connOleDb is opened when closed and left open on return.
        /// </summary>
        public static DataSet GetPrescriptionData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, String Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // Every branch rewrites this template with Replace, so each placeholder word is
                // renamed wherever it appears, including inside the caller's condition text. Both
                // date bounds are inclusive.
                String whereSnippet = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "") whereSnippet += " AND (" + PatientID + ")";
                if (CareProviderID != "") whereSnippet += " AND (" + CareProviderID + ")";

                DataTable dataTable = new DataTable();
                // Tables.Add with a name throws DuplicateNameException if the DataSet already
                // holds a table called "Prescription", so a second call with the same DataSet
                // fails and the exception reaches the caller through the rethrow at the end.
                dataTable = EPRtables.Tables.Add("Prescription");
                DataColumnCollection columns = dataTable.Columns;
                // Every output column is a string, including Date, which the final loop fills from
                // the intermediate column xDate.
                columns.AddRange(new DataColumn[] { new DataColumn("Date", typeof(String)), new DataColumn("PatientID", typeof(String)), new DataColumn("CareProviderID", typeof(String)), new DataColumn("Signature", typeof(String)), new DataColumn("ATC", typeof(String)),
                    new DataColumn("REIT", typeof(String)), new DataColumn("MedText", typeof(String)), new DataColumn("MedType", typeof(String)), new DataColumn("Strength", typeof(String)), new DataColumn("PkSize", typeof(String)),
                    new DataColumn("PkID", typeof(String)), new DataColumn("PkNum", typeof(String)), new DataColumn("RefCode", typeof(String)),new DataColumn("DSSN", typeof(String)), new DataColumn("DSSNshort", typeof(String)), 
                    new DataColumn("FormGroup", typeof(String)), new DataColumn("Status", typeof(String)), 
                    new DataColumn("Standing", typeof(String)), new DataColumn("ContactID", typeof(String)),
                    new DataColumn("FNR", typeof(String)),new DataColumn("Gender", typeof(String))  });
                String SqlStatement = "";

                // Holds whatever intermediate result the chosen branch produces. If EPRsystem
                // matches none of the branches, it stays an empty table with no columns, the final
                // loop adds nothing, and an empty "Prescription" table is returned.
                DataTable dataTableOleDb = new DataTable();
                // Only the Vision branch fills this table; for every other system it stays empty,
                // yet the final loop still passes it to OperatorIDtoInit for each CareProviderID
                // and Signature.
                DataTable dtOleDbPersonell = new DataTable();

                // Infodoc is tested by its own if, apart from the chain that starts at SystemX;
                // none of that chain's conditions hold for Infodoc, so only this query runs.
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Only a closed connection is opened; a connection in any other state is used
                    // as it is.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    whereSnippet = whereSnippet.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // Example: FromDate and ToDate on the same day D give HendDatetm>='D' AND
                    // HendDatetm<='D 23:59:59', with D written as yyyyMMdd, so the whole last day
                    // is included.
                    whereSnippet = whereSnippet.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'"+FromDate.ToString("yyyyMMdd")+"'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The minEvent subquery keeps, for each note, only the lowest ID among its
                    // events of type 64. The join on both that ID and the note ID then matches
                    // each note with a single event, session and user, so a note carrying several
                    // such events is not repeated. ContactType is an outer join, so a prescription
                    // without a consultation type is kept with a null ContactID, which the final
                    // loop leaves unset.
                    SqlStatement = "SELECT SysEventType, IDSYS.SYSUSER.Signature as CareProviderID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.JOUHEND.HendDatetm as xDate,\r\n"
                                + "                            IDSYS.JouRpPrescription.ATC, IDSYS.JOUHEND.JouHendID, IDSYS.JouRpPrescription.Name as MedText, IDSYS.JouRpPrescription.Form as MedType, IDSYS.JouRpPrescription.Strength as Strength,\r\n"
                                + "                            IDSYS.JouRpPrescription.QuantityStr PkSize, IDSYS.JouRpPrescription.NumberPackages as PkNum, IDSYS.JouRpPrescription.Paragraph as RefCode, IDSYS.JouRpPrescription.Reit, ContactType.JouNotatId AS ContactID,\r\n"
                                + "                            IDSYS.JouRpPrescription.ProductNR, IDSYS.JouRpPrescription.SepositDatetm, IDSYS.JouRpPrescription.RpType, IDSYS.JouRpPrescription.DSSN,  '' as DSSNshort, IDSYS.JouRpPrescription.RpType as Standing, \r\n"
                                + "                            IDSYS.JouRpPrescription.DeliveryGroup as FormGroup, IDSYS.JouRpPrescription.ProductNR as PkID, '' as Status, '0000000000000' as FNR, '0' as Gender  \r\n"
                                + "                            FROM IDSYS.JouRpPrescription INNER JOIN\r\n"
                                + "                            IDSYS.JOUNOTAT ON IDSYS.JouRpPrescription.JouNotat_Id=IDSYS.JOUNOTAT.JouNotatId INNER JOIN\r\n"
                                + "                            IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID INNER JOIN\r\n"
                                + "                            IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id=IDSYS.JOUKART.JourID INNER JOIN \r\n"
                                + "                            IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN \r\n"
                                + "                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN \r\n"
                                + "                            (  \r\n"
                                + "                                SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN \r\n"
                                + "                                IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN\r\n"
                                + "                                IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN\r\n"
                                + "                                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID \r\n"
                                + "                                WHERE SysEventType = 64 \r\n"
                                + "                                GROUP BY IDSYS.JouNotat.JouNotatId \r\n"
                                + "                            ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN\r\n"
                                + "                            IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id=IDSYS.SYSSESSION.SysSessionId INNER JOIN\r\n"
                                + "                            IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id=IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN \r\n"
                                + "                            ( \r\n"
                                + "                                SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN \r\n"
                                + "                                IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN \r\n"
                                + "                                IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id \r\n"
                                + "                            ) AS ContactType ON ContactType.JouNotatId = IDSYS.JOUNOTAT.JouNotatId " + whereSnippet + " AND SysEventType=64";  
                    dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
                }
                if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // SystemX dates are written as yyyy-MM-dd, and unlike the Infodoc, WinMed3 and
                    // Opus branches no time is appended to the upper bound.
                    whereSnippet = whereSnippet.Replace("DateField", "MEDT.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    whereSnippet = whereSnippet.Replace("PatientID", "MEDT.ID").Replace("CareProviderID", "MEDT.INIT");
                    // MEDLEXT is an inner join on MEDLNUMB, so prescriptions without a matching
                    // MEDLEXT row are not returned. DSSNKORT feeds both DSSN and DSSNshort.
                    SqlStatement = "SELECT MEDT.ID as PatientID, MEDT.DATO as xDate, MEDT.INIT as CareProviderID, MEDT.INIT as Signature, MEDLEXT.ATCCODE as ATC, MEDT.REIT as REIT, MEDT.MED as MedText, \r\n"
                        + "                            MEDT.MTYPE as MedType, MEDT.STYRKE as Strength, MEDLEXT.ARTICLENO as PkID, MEDT.UNITNUMBER as PkSize, MEDT.PACKNMBR as PkNum, PUNKT as RefCode, DSSNKORT as DSSN, DSSNKORT as DSSNshort, \r\n"
                        + "                            MEDT.FASTMED as Standing, '' as ContactID, MEDT.PRINTTYPE as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender    \r\n"
                        + "                            FROM MEDT JOIN MEDLEXT ON MEDLEXT.MEDLNUMB = MEDT.MEDLNUMB " + whereSnippet + " ORDER BY MEDT.ID, MEDT.DATO";
                    dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
 
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    //Build timespan to ensure retrieval up to last second of the day.
                    TimeSpan endOfDayTime = new TimeSpan(0, 23, 59, 59);
                    // From and To bound the PRO query, while nikiFromDate and nikiToDate bound the
                    // FMNorway query. The classification below narrows one pair or the other so
                    // that each source covers its part of the requested range.
                    DateTime From = FromDate;
                    DateTime To = ToDate;
                    // Adding 23:59:59 to a ToDate at midnight gives the last second of that day.
                    DateTime nikiFromDate = FromDate; DateTime nikiToDate = ToDate.Add(endOfDayTime);

                    // These user ID and initials rows are handed to OperatorIDtoInit twice: here
                    // to build the FMNorway filter, and in the final loop for the writer and owner
                    // IDs.
                    SqlStatement = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    dtOleDbPersonell = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
                    // The FMNorway calls get their own filter text instead of the shared template.
                    // It is built from CareProviderID, trimmed first (so " 17 " becomes "17") and
                    // then passed through OperatorIDtoInit with the user table.
                    String fmWhereSnippet = "CareProviderID = '" + StringManipulation.OperatorIDtoInit(CareProviderID.ToString().Trim(), dtOleDbPersonell) + "'";
                    // fm chooses the sources: 0 reads only the PRO tables, 2 only FMNorway, and 1
                    // reads both with the range split. It stays 0 when FMDatabaseExists returns
                    // false or no first date comes back.
                    int fm = 0;
                    bool fmExists = FMNorway.FMDatabaseExists(PatientID, fmWhereSnippet, nikiFromDate, nikiToDate);
                    if (fmExists)
                    {
                        DateTime? fmStart = FMNorway.GetFirstFMDate();
                        if (fmStart != null)
                        {
                            CultureInfo fmDateFormat = new CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
                            // ToString and Parse run in the same current culture, so this round
                            // trip yields the same date and time cut to whole seconds, since the
                            // default format has no fractional seconds.
                            DateTime fmStartDate = DateTime.Parse(fmStart.Value.ToString(), fmDateFormat);
                            // Let S be fmStartDate. If both bounds fall before S, fm is 0 and the
                            // original range is kept. If FromDate is on or after S, fm is 2 and
                            // FMNorway covers FromDate to the end of ToDate. Otherwise the range
                            // straddles S, fm is 1, PRO reads up to S and FMNorway reads from S to
                            // the end of ToDate. Example: a range from a week before S to a week
                            // after gives fm 1.
                            if (FromDate < fmStartDate & ToDate < fmStartDate) { fm = 0; From = FromDate; To = ToDate; }
                            else if (FromDate >= fmStartDate) { fm = 2; nikiFromDate = FromDate; nikiToDate = ToDate.Add(endOfDayTime); }
                            else { fm = 1; To = fmStartDate; nikiFromDate = fmStartDate; }
                        }
                    }

                    // PRO
                    if (fm == 0 | fm == 1)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                        // From and To differ from the caller's dates only when fm is 1. Appending
                        // 23:59:59 to To's date makes the upper bound reach the end of that day.
                        whereSnippet = whereSnippet.Replace("DateField", "WRITTEN_TS").Replace("FromDate", "'" + From.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + To.ToString("yyyy-MM-dd") + " 23:59:59'");
                        // The caller's CareProviderID condition filters on PP.OWNER_ID, while the
                        // output CareProviderID column comes from WRITER_ID.
                        whereSnippet = whereSnippet.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "PP.OWNER_ID");
                        // Only rows with PREV_STAT '-' are returned. Writer and owner IDs are cast
                        // to char(10) so they reach OperatorIDtoInit as text.
                        SqlStatement = "select PAT_ID as PatientID, WRITTEN_TS as xDate, CAST(PP.WRITER_ID as char(10)) as CareProviderID, CAST(PP.OWNER_ID as char(10)) as Signature, ATC_CODE as ATC, PREV_REIT as REIT, \r\n"
                                + "                            M.NAME as MedText, FORMAT as MedType, STR as Strength, PP.PACK_ID as PkID, MP_SIZE as PkSize, Pack_count as PkNum, PREV_POINT as RefCode, \r\n"
                                + "                            PREV_USAGE as DSSN, PREV_SHORTDOS as DSSNshort, PP.CONTACT_ID as ContactID, '     ' as Standing, \r\n"
                                + "                            Restrictions as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender   \r\n"
                                + "                            from PREV_PRESCRIPTION PP INNER JOIN \r\n"
                                + "                            CONTACT C ON C.CONTACT_ID = PP.CONTACT_ID INNER JOIN \r\n"
                                + "                            MED_PACK MP ON MP.PACK_ID = PP.PACK_ID INNER JOIN\r\n"
                                + "                            MED M ON M.MED_ID = MP.MED_ID " + whereSnippet + " AND (PREV_STAT = '-') ORDER BY PAT_ID, WRITTEN_TS";
                        dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
                    }
                    
                    // FINALE MEDISINSK
                    if (fm == 1 | fm == 2)
                    {
                        // If need to add in FINALE MEDISINSK data
                        if (fm == 2)
                        {
                            // With fm 2 there is no PRO result, so GetFMdata receives this empty
                            // table carrying the shared aliases. xDate is typed DateTime because
                            // the final loop casts that column directly with (DateTime).
                            DataTable dataTableOleDbFM = new DataTable();
                            DataColumnCollection columnsFM = dataTableOleDbFM.Columns;
                            columnsFM.AddRange(new DataColumn[] { new DataColumn("xDate", typeof(DateTime)), new DataColumn("PatientID", typeof(String)), new DataColumn("CareProviderID", typeof(String)), new DataColumn("Signature", typeof(String)), new DataColumn("ATC", typeof(String)),
                            new DataColumn("REIT", typeof(String)), new DataColumn("MedText", typeof(String)), new DataColumn("MedType", typeof(String)), new DataColumn("Strength", typeof(String)), new DataColumn("PkSize", typeof(String)),
                            new DataColumn("PkID", typeof(String)), new DataColumn("PkNum", typeof(String)), new DataColumn("RefCode", typeof(String)),new DataColumn("DSSN", typeof(String)), new DataColumn("DSSNshort", typeof(String)), 
                            new DataColumn("FormGroup", typeof(String)), new DataColumn("Status", typeof(String)), 
                            new DataColumn("Standing", typeof(String)), new DataColumn("ContactID", typeof(String)),
                            new DataColumn("FNR", typeof(String)),new DataColumn("Gender", typeof(String))  });
                            // For fm 2, nikiFromDate and nikiToDate run from FromDate to the last
                            // second of ToDate. On the else line for fm 1, the table already
                            // holding the PRO rows is passed instead of an empty one, and the
                            // returned table replaces dataTableOleDb in both cases.
                            SqlStatement = FMNorway.GetQuery(PatientID, fmWhereSnippet, nikiFromDate, nikiToDate);
                            dataTableOleDb = FMNorway.GetFMdata(dataTableOleDbFM, SqlStatement);
                        }
                        else { SqlStatement = FMNorway.GetQuery(PatientID, fmWhereSnippet, nikiFromDate, nikiToDate); dataTableOleDb = FMNorway.GetFMdata(dataTableOleDb, SqlStatement); }
                    }
                }

 

                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    //Build timespan to ensure retrieval up to last second of the day.
                    TimeSpan endOfDayTime = new TimeSpan(0, 23, 59, 59);
                    DateTime From = FromDate;
                    DateTime To = ToDate;
                    DateTime nikiFromDate = FromDate; DateTime nikiToDate = ToDate.Add(endOfDayTime);

                    int fm = 0;
                    // Unlike Vision, the raw CareProviderID condition text goes to FMNorway here,
                    // and no user table is loaded, so the final loop's ID conversion runs against
                    // the empty table.
                    bool fmExists = FMNorway.FMDatabaseExists(PatientID, CareProviderID, nikiFromDate, nikiToDate);
                    if (fmExists)
                    {
                        DateTime? fmStart = FMNorway.GetFirstFMDate();
                        if (fmStart != null)
                        {
                            CultureInfo fmDateFormat = new CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
                            // The same cut to whole seconds and the same three-way split as in the
                            // Vision branch decide fm, From, To and the niki dates.
                            DateTime fmStartDate = DateTime.Parse(fmStart.Value.ToString(), fmDateFormat);
                            if (FromDate < fmStartDate & ToDate < fmStartDate) { fm = 0; From = FromDate; To = ToDate; }
                            else if (FromDate >= fmStartDate) { fm = 2; nikiFromDate = FromDate; nikiToDate = ToDate.Add(endOfDayTime); }
                            else { fm = 1; To = fmStartDate; nikiFromDate = fmStartDate; }
                        }
                    }

                    // PRO
                    if (fm == 0 | fm == 1)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                        // Winmed2 date literals are month/day/year inside braces, formatted with
                        // the invariant culture so the separators are slashes whatever the machine
                        // culture. No time is appended to the upper bound.
                        whereSnippet = whereSnippet.Replace("DateField", "DATO").Replace("FromDate", "{" + From.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + To.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}");
                        whereSnippet = whereSnippet.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                        // ContactID is the constant -1 for every Winmed2 row. Every query here
                        // returns fixed literal values for FNR and Gender, so those output columns
                        // never vary.
                        SqlStatement = "SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, ATCNR as ATC, REIT, MEDIKAMENT as MedText, \r\n"
                            + "                            TYPE as MedType, STYRKE as Strength, VARENR as PkID, ANTALL as PkSize, ANTPK as PkNum, REFPUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, \r\n"
                            + "                            FASTMED as Standing, -1 as ContactID, LMGRP as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender   \r\n"
                            + "                            FROM Tbl00018 " + whereSnippet + " ORDER BY PASIENTID, DATO";
                        dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
                    }
                    
                    // FINALE MEDISINSK
                    if (fm == 1 | fm == 2)
                    {
                        // If need to add in FINALE MEDISINSK data
                        if (fm == 2)
                        {
                            DataTable dataTableOleDbFM = new DataTable();
                            DataColumnCollection columnsFM = dataTableOleDbFM.Columns;
                            columnsFM.AddRange(new DataColumn[] { new DataColumn("xDate", typeof(DateTime)), new DataColumn("PatientID", typeof(String)), new DataColumn("CareProviderID", typeof(String)), new DataColumn("Signature", typeof(String)), new DataColumn("ATC", typeof(String)),
                            new DataColumn("REIT", typeof(String)), new DataColumn("MedText", typeof(String)), new DataColumn("MedType", typeof(String)), new DataColumn("Strength", typeof(String)), new DataColumn("PkSize", typeof(String)),
                            new DataColumn("PkID", typeof(String)), new DataColumn("PkNum", typeof(String)), new DataColumn("RefCode", typeof(String)),new DataColumn("DSSN", typeof(String)), new DataColumn("DSSNshort", typeof(String)), 
                            new DataColumn("FormGroup", typeof(String)), new DataColumn("Status", typeof(String)), 
                            new DataColumn("Standing", typeof(String)), new DataColumn("ContactID", typeof(String)),
                            new DataColumn("FNR", typeof(String)),new DataColumn("Gender", typeof(String))  });
                            SqlStatement = FMNorway.GetQuery(PatientID, CareProviderID, nikiFromDate, nikiToDate);
                            dataTableOleDb = FMNorway.GetFMdata(dataTableOleDbFM, SqlStatement);
                        }
                        else { SqlStatement = FMNorway.GetQuery(PatientID, CareProviderID, nikiFromDate, nikiToDate); dataTableOleDb = FMNorway.GetFMdata(dataTableOleDb, SqlStatement); }
                    }
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // These are the same yyyyMMdd and 23:59:59 bounds as Infodoc. The
                    // CareProviderID placeholder filters on signature, while the output
                    // CareProviderID comes from usersign.
                    whereSnippet = whereSnippet.Replace("DateField", "[date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereSnippet = whereSnippet.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    SqlStatement = "SELECT patientId as PatientID, [date] as xDate, usersign as CareProviderID, signature as Signature, ATCcode as ATC, iter as REIT, MedName as MedText, \r\n"
                            + "                            [type] as MedType, Strength as Strength, medicineID as PkID, Number as PkSize, numberPacks as PkNum, RefPoint as RefCode, '' as DSSN, '' as DSSNshort, \r\n"
                            + "                            '' as Standing, contactId as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender  \r\n"
                            + "                            FROM Prescriptions " + whereSnippet + " ORDER BY patientID, [date]";
                    dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    whereSnippet = whereSnippet.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereSnippet = whereSnippet.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");
                    // The query already has its own WHERE on Kode, so the shared filter's leading
                    // WHERE is turned into AND. ATC comes back blank and is filled per word below.
                    // The extra null SepDate column exists only in this result, and only the row
                    // copy below reads it.
                    SqlStatement = "SELECT PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, [USER_ID] as Signature, Tekst as MedText, \r\n"
                        + "                    '       ' as ATC, '' as REIT, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, \r\n"
                        + "                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate    \r\n"
                        + "                    FROM Journal WHERE Kode='22200' " + whereSnippet.Replace("WHERE", "AND") + " ORDER BY PID, Dato";
                    dataTableOleDb = OleDBRelated.GetOleDbData(SqlStatement, connOleDb);

                    // Håndterer tilfelle hvor journalen inneholder flere legemidler enn de som stemmer med FEST.
                    Dictionary<string, string> hashList = StringManipulation.BuildATCdictionary();
                    // Build array for matching existing SubstFk
                    String[] fullList = StringManipulation.BuildATCodeArray();
 
                    // create new table for storing prescription data
                    DataTable newDataTable = dataTableOleDb.Clone();

                    // Only rows whose MedText starts with "Resept:" produce output. Any other or
                    // null text is dropped, because only rows added to newDataTable survive the
                    // swap at the end of this branch.
                    foreach (DataRow rad in dataTableOleDb.Rows)
                    {
                        if (!rad["MedText"].Equals(DBNull.Value))
                        {

                            // format but extract specific search key-word
                            string tekst = rad["MedText"].ToString();
                            // StartsWith with a string argument is case-sensitive and uses the
                            // current culture, so a lower-case "resept:" prefix does not match.
                            if( tekst.StartsWith("Resept:"))
                            {
                                // Split text into subelements and store for usage
                                String[] elementerIRad = tekst.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                // Every word is looked up, including the leading "Resept:" itself.
                                // Each word that yields an ATC code becomes its own output row, so
                                // a text naming two medicines gives two rows with the same
                                // patient, date and provider.
                                for (int r = 0; r < elementerIRad.Length; r++)
                                {
                                    // An exception while handling one word skips only that word;
                                    // the loop moves on to the next one.
                                    try
                                    {
                                        // Get ATC code from FEST register
                                        string ATC = "";
                                        // The FEST dictionary is tried first. The medication-name
                                        // array is consulted only when that lookup gives a blank
                                        // or whitespace result.
                                        ATC = StringManipulation.GetATCcodeFromFEST(elementerIRad[r], hashList);
                                        // Dersom det ikke ble funnet noen match - se kun etter riktig LM
                                        if (ATC.Trim() == "") ATC = StringManipulation.GetATCcodeFromMedicationName(elementerIRad[r], fullList);

                                        if (ATC != "")
                                        {
                                            bool isMed = true;
                                            // Sjekk om legemidlet er Duraphat - isåfall fanges det opp som LM, og må derfor spesialbehandles.
                                            if (elementerIRad[r].ToLower() == "duraphat")
                                            {
                                                // A duraphat word, in any letter case, is kept only
                                                // if the word before starts with resept or the word
                                                // after starts with tann. At either end of the array
                                                // the index is out of range, the exception is
                                                // swallowed, and that neighbour simply does not
                                                // count. Example: in "Resept: Duraphat" the word is
                                                // kept because "resept:" precedes it.
                                                isMed = false;
                                                // Sjekk om det står Resept før og tann etter - i såfall er det Duraphat Tannkrem og er LM
                                                try { if (elementerIRad[r - 1].ToLower().StartsWith("resept")) isMed = true; } catch (Exception) { }
                                                try { if (elementerIRad[r + 1].ToLower().StartsWith("tann")) isMed = true; }  catch (Exception) { }
                                            }
                                            if (isMed)
                                            {
                                                // newDataTable is a clone of the Opus result, so it
                                                // has SepDate and all the aliases. MedText is set to
                                                // the single matched word rather than the whole
                                                // journal text.
                                                DataRow newDataRow = newDataTable.NewRow();

                                                if (!rad["PatientID"].Equals(DBNull.Value)) newDataRow["PatientID"] = rad["PatientID"].ToString().Trim();
                                                if (!rad["xDate"].Equals(DBNull.Value)) newDataRow["xDate"] = rad["xDate"];
                                                newDataRow["CareProviderID"] = rad["CareProviderID"].ToString().Trim();
                                                newDataRow["Signature"] = rad["Signature"].ToString().Trim();
                                                newDataRow["ATC"] = ATC;
                                                newDataRow["MedText"] = elementerIRad[r];
                                                newDataRow["ContactID"] = rad["ContactID"];
                                                newDataRow["REIT"] = rad["REIT"];
                                                newDataRow["MedType"] = rad["MedType"];
                                                newDataRow["Strength"] = rad["Strength"];
                                                newDataRow["PkID"] = rad["PkID"];
                                                newDataRow["PkSize"] = rad["PkSize"];
                                                newDataRow["PkNum"] = rad["PkNum"];
                                                newDataRow["RefCode"] = rad["RefCode"];
                                                newDataRow["DSSN"] = rad["DSSN"];
                                                newDataRow["DSSNshort"] = rad["DSSNshort"];
                                                newDataRow["Standing"] = rad["Standing"];
                                                newDataRow["ContactID"] = rad["ContactID"];
                                                newDataRow["FormGroup"] = rad["FormGroup"];
                                                newDataRow["Status"] = rad["Status"];
                                                newDataRow["FNR"] = rad["FNR"];
                                                newDataRow["Gender"] = rad["Gender"];
                                                newDataRow["SepDate"] = rad["SepDate"];
                                                newDataTable.Rows.Add(newDataRow);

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

                    // From here on the final loop reads the expanded per-medicine rows, not the
                    // raw journal rows.
                    dataTableOleDb = newDataTable;
                }

                // Parse varibles to dataTable
                foreach (DataRow rad in dataTableOleDb.Rows)
                {
                    // A failure on any row, such as an xDate that is not a DateTime or a column
                    // the intermediate table lacks, drops only that row, and the loop continues.
                    try
                    {
                        DataRow newRow = dataTable.NewRow();
                        // A DBNull source value leaves the output cell as DBNull rather than an
                        // empty string.
                        if (!rad["PatientID"].Equals(DBNull.Value)) newRow["PatientID"] = rad["PatientID"].ToString().Trim();
                        // Example: an xDate at 14:05 gives the day as yyyyMMdd followed by "
                        // 14:05:00". The 24-hour HH keeps morning and afternoon times apart.
                        if (!rad["xDate"].Equals(DBNull.Value)) { DateTime convDate = (DateTime)(rad["xDate"]); newRow["Date"] = convDate.ToString("yyyyMMdd HH:mm:ss"); }
                        // Both ID columns go through OperatorIDtoInit with the user table, which
                        // has rows only in the Vision case.
                        if (!rad["CareProviderID"].Equals(DBNull.Value)) newRow["CareProviderID"] = StringManipulation.OperatorIDtoInit(rad["CareProviderID"].ToString().Trim(), dtOleDbPersonell);
                        if (!rad["Signature"].Equals(DBNull.Value)) newRow["Signature"] = StringManipulation.OperatorIDtoInit(rad["Signature"].ToString().Trim(), dtOleDbPersonell);
                        if (!rad["ATC"].Equals(DBNull.Value)) newRow["ATC"] = rad["ATC"].ToString().Trim();
                        if (!rad["REIT"].Equals(DBNull.Value)) newRow["REIT"] = rad["REIT"].ToString().Trim();
                        if (!rad["MedText"].Equals(DBNull.Value)) newRow["MedText"] = rad["MedText"].ToString().Trim();
                        if (!rad["MedType"].Equals(DBNull.Value)) newRow["MedType"] = rad["MedType"].ToString().Trim();
                        if (!rad["Strength"].Equals(DBNull.Value)) newRow["Strength"] = rad["Strength"].ToString().Trim();
                        if (!rad["PkID"].Equals(DBNull.Value)) newRow["PkID"] = rad["PkID"].ToString().Trim();
                        if (!rad["PkSize"].Equals(DBNull.Value)) newRow["PkSize"] = rad["PkSize"].ToString().Trim();
                        if (!rad["PkNum"].Equals(DBNull.Value)) newRow["PkNum"] = rad["PkNum"].ToString().Trim();
                        if (!rad["RefCode"].Equals(DBNull.Value)) newRow["RefCode"] = rad["RefCode"].ToString().Trim();
                        if (!rad["DSSN"].Equals(DBNull.Value)) newRow["DSSN"] = rad["DSSN"].ToString().Trim();
                        if (!rad["DSSNshort"].Equals(DBNull.Value)) newRow["DSSNshort"] = rad["DSSNshort"].ToString().Trim();
                        if (!rad["Standing"].Equals(DBNull.Value)) newRow["Standing"] = rad["Standing"].ToString().Trim();
                        // Each digit from 1 to 4 is replaced everywhere in the string, in this
                        // order: "1" to "A", "2" to "B", "3" to "C", "4" to "F". So "12" becomes
                        // "AB", and any other characters are left as they are.
                        if (!rad["FormGroup"].Equals(DBNull.Value)) newRow["FormGroup"] = rad["FormGroup"].ToString().Trim().Replace("1", "A").Replace("2", "B").Replace("3", "C").Replace("4", "F");
                        if (!rad["Status"].Equals(DBNull.Value)) newRow["Status"] = rad["Status"].ToString().Trim();
                        if (!rad["ContactID"].Equals(DBNull.Value)) newRow["ContactID"] = rad["ContactID"].ToString().Trim();
                        if (!rad["FNR"].Equals(DBNull.Value)) newRow["FNR"] = rad["FNR"].ToString().Trim();
                        if (!rad["Gender"].Equals(DBNull.Value)) newRow["Gender"] = rad["Gender"].ToString().Trim();
                        dataTable.Rows.Add(newRow);
                    }
                    catch (Exception)
                    {
                    }
                }

                // The DataSet passed in is returned, now holding the filled "Prescription" table.
                return EPRtables;
            }
            catch (Exception)
            {
                // The bare throw rethrows with the original stack trace, so the caller sees the
                // first failure outside the per-row and per-word catches unchanged.
                throw;
            }
        }
    }
}

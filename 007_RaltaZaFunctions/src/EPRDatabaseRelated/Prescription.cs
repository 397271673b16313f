/*
 * Pulls prescription records for a date range out of one of several patient-record back ends and
 * adds them to the caller's DataSet as a table named "Prescription", made of fixed string columns.
 * GetPrescriptionData starts from one WHERE-clause template and swaps in each system's column
 * names and date format. It then runs that system's SQL through OleDBRelated, or fetches FM data
 * through FMNorway. Finally it copies every returned row into the common table, trimming text,
 * formatting the date and turning user IDs into initials. GetUniqueEventIds supplies a temp-table
 * prelude that the Infodoc query joins on. The OleDb connection is opened here when closed, and no
 * code here closes it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using RaltaZa.Functions.Utilities;
using RaltaZa.Enumerations;



namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Stateless holder for the prescription extract. The only shared state is the public
    /// GetMaxEventID field, which GetUniqueEventIds reads on each call.
    /// </summary>
    public static class Prescription
    {
        /// <summary>
        /// Returns a SQL batch, not data. It fills temp table #MinEvent with one row per note
        /// (JouNotatId) and one event ID, taken by the GetMaxEventID aggregate. The second
        /// statement adds type-64 events only for notes that have no type-16 row yet, so each note
        /// keeps at most one row. The Infodoc query in GetPrescriptionData is appended directly
        /// after this text, so both must run as one batch on the same connection for #MinEvent to
        /// exist when the SELECT joins it.
        /// </summary>
        static public string GetUniqueEventIds()
        {
            // {0} and {1} both receive GetMaxEventID, so the same aggregate function picks the
            // event in both statements. With "MAX", a note holding signing events 5 and 9 keeps 9.
            string query = String.Format(@"SELECT IDSYS.JouNotat.JouNotatId, {0}(IDSYS.SYSEVENT.SySEventID) AS SysEventID INTO #MinEvent FROM IDSYS.JouNotat INNER JOIN 
                            IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                            IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                            WHERE SysEventType = 16 --Signing event
                            GROUP BY IDSYS.JouNotat.JouNotatId;

                            INSERT INTO #MinEvent
                            SELECT IDSYS.JouNotat.JouNotatId, {1}(IDSYS.SYSEVENT.SySEventID) AS SysEventID  FROM IDSYS.JouNotat INNER JOIN 
                            IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                            IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                            IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                            WHERE SysEventType = 64 --
                            AND NOT EXISTS(SELECT 1 FROM #MinEvent m WHERE m.JouNotatId = IDSYS.JouNotat.JouNotatId)
                            GROUP BY IDSYS.JouNotat.JouNotatId ", GetMaxEventID, GetMaxEventID);
            // Plain string with no parameters. GetPrescriptionData concatenates it in front of the
            // main SELECT.
            return query;

        }
        /// <summary>
        /// Name of the SQL aggregate that GetUniqueEventIds inserts into both statements. It is
        /// public and not readonly, so a value assigned here changes the event chosen per note for
        /// every later call.
        /// </summary>
        static public string GetMaxEventID = "MAX";
        /// <summary>
        /// Builds the "Prescription" table inside EPRtables and returns that same DataSet.
        /// PatientID and CareProviderID are SQL condition fragments that use those two words as
        /// tokens, or "" to skip them. Argument is an extra fragment appended as-is; only the
        /// Infodoc, SystemX and WinMed3 branches use it. Any EPRsystem value that no branch handles
        /// leaves extractdata with no columns and no rows. The result is then an empty Prescription
        /// table.
        /// </summary>
        static public DataSet GetPrescriptionData(EPRtypes EPRsystem, string  PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
        	    {
                    // Template shared by all branches. DateField, FromDate, ToDate, PatientID and
                    // CareProviderID are placeholder words that each branch replaces by plain text
                    // substitution, so the same words inside the caller's fragments are rewritten
                    // too. For example, PatientID "PatientID = '17'" becomes
                    // "(IDSYS.JouKart.RegKontaktID = '17')" for Infodoc.
                    string filters = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                    if (PatientID != "")
                        filters = filters + " AND (" + PatientID + ")";
                    if (CareProviderID != "")
                        filters = filters + " AND (" + CareProviderID + ")";

                    //Creating an "extractsheet" (datatable) where desired EPR data will be appended
                    DataTable extractsheet = new DataTable();
                    // DataTableCollection.Add throws if the DataSet already holds a table named
                    // "Prescription", so each DataSet can go through this method only once. The
                    // columns added below are all strings, including Date.
                    extractsheet = EPRtables.Tables.Add("Prescription");
                    extractsheet.Columns.AddRange(new DataColumn[] {new DataColumn("Date", typeof(string)), new DataColumn("PatientID", typeof(string)),
                                                                new DataColumn("CareProviderID", typeof(string)), new DataColumn("Signature", typeof(string)),
                                                                new DataColumn("ATC", typeof(string)),new DataColumn("REIT", typeof(string)),
                                                                new DataColumn("MedText", typeof(string)),new DataColumn("MedType", typeof(string)),
                                                                new DataColumn("Strength", typeof(string)),new DataColumn("PkSize", typeof(string)),
                                                                new DataColumn("PkID", typeof(string)),new DataColumn("PkNum", typeof(string)),
                                                                new DataColumn("RefCode", typeof(string)),new DataColumn("DSSN", typeof(string)),
                                                                new DataColumn("DSSNshort", typeof(string)),new DataColumn("FormGroup", typeof(string)),
                                                                new DataColumn("Status", typeof(string)),new DataColumn("Standing", typeof(string)),
                                                                new DataColumn("ContactID", typeof(string)),new DataColumn("FNR", typeof(string)),
                                                                new DataColumn("Gender", typeof(string))});



                    // Each branch leaves its rows in extractdata, and the copy loop at the end
                    // reads them by column alias. Every branch must therefore return PatientID,
                    // xDate, CareProviderID, Signature and the other aliased columns, with xDate
                    // as a DateTime.
                    string query = "";
                    DataTable extractdata = new DataTable();
                    // Only the Vision branch fills userData, from SYS_USER. Every other branch
                    // passes this empty table to OperatorIDtoInit in the final loop.
                    DataTable userData = new DataTable();
                    if (EPRsystem == EPRtypes.Infodoc)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed))
                            connOleDb.Open();

                        // The ID tokens are replaced first and the date tokens second, each with
                        // Infodoc column names. Dates are written as unseparated yyyyMMdd strings,
                        // and the end date gets " 23:59:59" so that records from the whole last
                        // day fall inside the range.
                        filters = filters.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                        filters = filters.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                        // Treats a null Argument like "", so no extra condition is added.
                        if (Argument == null)
                            Argument = "";
                        if (Argument != "")
                        {
                            // Argument is appended straight after the closing parenthesis, so it
                            // must bring its own leading " AND ". Its ATCcode token becomes the
                            // Infodoc ATC column.
                            Argument = Argument.Replace("ATCcode", "IDSYS.JouRpPrescription.ATC");
                            filters = filters + Argument;
                        }

                        // Joining #MinEvent on both event ID and note ID limits each prescription
                        // to the one event chosen per note. The signing user reached through that
                        // event's session fills both CareProviderID and Signature. SepositDatetm
                        // falls back to the date of the prescription that renewed this one, cut to
                        // midnight by DATEADD/DATEDIFF, when its own value is NULL.
                        query = GetUniqueEventIds() + @"
                SELECT SysEventType, IDSYS.SYSUSER.SysUserID AS CareProviderID, IDSYS.SYSUSER.SysUserID AS Signature, IDSYS.JOUKART.RegKontaktID as PatientID, CONVERT(datetime, IDSYS.JouHend.HendDatetm) AS xDate,
                IDSYS.JouRpPrescription.ATC, IDSYS.JOUHEND.JouHendID, IDSYS.JouRpPrescription.Name as MedText, IDSYS.JouRpPrescription.Form as MedType, IDSYS.JouRpPrescription.Strength as Strength,
                IDSYS.JouRpPrescription.QuantityStr as PkSize, IDSYS.JouRpPrescription.NumberPackages as PkNum, IDSYS.JouRpPrescription.Paragraph as RefCode, IDSYS.JouRpPrescription.Reit, IDSYS.JOUNOTAT.JouNotatId AS ContactID,
                IDSYS.JouRpPrescription.ProductNR, ISNULL(IDSYS.JouRpPrescription.SepositDatetm, DATEADD(dd, 0, DATEDIFF(dd, 0, RenewedPrescription.PrescriptionDate))) AS SepositDatetm, 
                IDSYS.JouRpPrescription.RpType as Standing, IDSYS.JouRpPrescription.DSSN,  '' as DSSNshort, IDSYS.JouRpPrescription.DeliveryGroup as FormGroup, IDSYS.JouRpPrescription.ProductNR as PkID, '' as Status, '0000000000000' as FNR, '0' as Gender
                FROM IDSYS.JouRpPrescription
                LEFT OUTER JOIN IDSYS.JouRpPrescription RenewedPrescription ON RenewedPrescription.RenewedPrescription_Id = IDSYS.JouRpPrescription.JouRpPrescriptionID INNER JOIN
                IDSYS.JOUNOTAT ON IDSYS.JouRpPrescription.JouNotat_Id = IDSYS.JOUNOTAT.JouNotatId INNER JOIN
                IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id = IDSYS.JOUHEND.JouHendID INNER JOIN
                IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id = IDSYS.JOUKART.JourID INNER JOIN
                IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN
                #MinEvent AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN
                IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionId INNER JOIN
                IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID " + filters + " Order by IDSYS.JOUKART.RegKontaktID, IDSYS.JOUHEND.HendDatetm";

                        // One command text runs the temp-table batch and the SELECT together. The
                        // result is sorted by patient and date.
                        extractdata = OleDBRelated.GetOleDbData(query, connOleDb);
                    }
                    else if (EPRsystem == EPRtypes.SystemX)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed))
                            connOleDb.Open();

                        // This system uses dashed yyyy-MM-dd dates, and no time is added to the
                        // end date. The comparison therefore runs against the bare date string.
                        filters = filters.Replace("DateField", "MEDT.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                        filters = filters.Replace("PatientID", "MEDT.ID").Replace("CareProviderID", "MEDT.INIT");

                        if (Argument == null)
                            Argument = "";
                        if (Argument != "")
                        {
                            Argument = Argument.Replace("ATCcode", "MEDLEXT.ATCCODE");
                            filters = filters + Argument;
                        }

                        // MEDT rows are joined to MEDLEXT on MEDLNUMB to get the ATC code and
                        // article number. DSSNKORT feeds both DSSN and DSSNshort, and ContactID
                        // comes back empty.
                        query = @"SELECT MEDT.ID as PatientID, MEDT.DATO as xDate, MEDT.INIT as CareProviderID, MEDT.INIT as Signature, MEDLEXT.ATCCODE as ATC, MEDT.REIT as REIT, MEDT.MED as MedText, 
                            MEDT.MTYPE as MedType, MEDT.STYRKE as Strength, MEDLEXT.ARTICLENO as PkID, MEDT.UNITNUMBER as PkSize, MEDT.PACKNMBR as PkNum, PUNKT as RefCode, DSSNKORT as DSSN, DSSNKORT as DSSNshort, 
                            MEDT.FASTMED as Standing, '' as ContactID, MEDT.PRINTTYPE as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender    
                            FROM MEDT JOIN MEDLEXT ON MEDLEXT.MEDLNUMB = MEDT.MEDLNUMB " + filters + " ORDER BY MEDT.ID, MEDT.DATO";

                        extractdata = OleDBRelated.GetOleDbData(query, connOleDb);
                    }
                    else if (EPRsystem == EPRtypes.Vision)
                    {
                        // TimeSpan(days, hours, minutes, seconds): adding it to ToDate moves the
                        // FM end to 23:59:59 of the last day. The Vision dates start equal to the
                        // caller's dates and change only in the mixed case below.
                        TimeSpan ts = new TimeSpan(00, 23, 59, 59);
                        DateTime FromDate_vision = FromDate;
                        DateTime ToDate_vision = ToDate;
                        DateTime FromDate_fm = FromDate;
                        DateTime ToDate_fm = ToDate.Add(ts);

                        // The user list is loaded before any other query. It serves both the FM
                        // care-provider filter and the ID-to-initials step in the final copy loop.
                        query = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                        userData = OleDBRelated.GetOleDbData(query, connOleDb);                       
                        // The FM query takes a full condition rather than the token template. For
                        // example, if OperatorIDtoInit turns the trimmed CareProviderID text into
                        // "ABC", the filter becomes "CareProviderID = 'ABC'".
                        string careproviderfilter = "CareProviderID = '" + StringManipulation.OperatorIDtoInit(CareProviderID.ToString().Trim(), userData) + "'";

                        int fmMode = 0;//0=Vision,1=FMNorway+Vision,2=FMNorway
                        // Mode stays 0, meaning only the Vision tables are read, unless FMNorway
                        // reports a usable database for this filter and range and also returns a
                        // first FM date.
                        bool fmGood = FMNorway.FMDatabaseExists(PatientID, careproviderfilter, FromDate_fm, ToDate_fm);
                        if (fmGood)
                        {
                            DateTime? firstdate = FMNorway.GetFirstFMDate();
                            if (firstdate != null)
                            {
                                System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
                                // The first FM date is converted to text and parsed back with a
                                // culture built from the current culture name, so the same culture
                                // governs both directions.
                                DateTime visionrelease = DateTime.Parse(firstdate.Value.ToString(), culture);
                                // Three cases, with R as the first FM date. A range ending before
                                // R reads only Vision. A range starting on or after R reads only
                                // FM. A range from R-5 to R+5 is split: Vision covers R-5 up to R,
                                // and FM covers R to the end of R+5, because ToDate_fm keeps its
                                // initial ToDate plus 23:59:59.
                                if (FromDate < visionrelease && ToDate < visionrelease)
                                {
                                    //Only use Vision (before release of FM in DIPS)
                                    fmMode = 0;
                                    FromDate_vision = FromDate;
                                    ToDate_vision = ToDate;
                                }
                                else if (FromDate >= visionrelease)
                                {
                                    //Only use FMNorway (after release of FM in DIPS)
                                    fmMode = 2;
                                    FromDate_fm = FromDate;
                                    ToDate_fm = ToDate.Add(ts);
                                }
                                else
                                {
                                    //Use both
                                    fmMode = 1;
                                    ToDate_vision = visionrelease;
                                    FromDate_fm = visionrelease;
                                }
                            }
                        }
                        if (fmMode == 0 || fmMode == 1)
                        {
                            if (connOleDb.State.Equals(ConnectionState.Closed))
                                connOleDb.Open();

                            // Token replacement happens here, inside the mode check, so in mode 2
                            // filters is never rewritten for Vision. The Vision dates are dashed,
                            // and the end date gets " 23:59:59".
                            filters = filters.Replace("DateField", "WRITTEN_TS").Replace("FromDate", "'" + FromDate_vision.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate_vision.ToString("yyyy-MM-dd") + " 23:59:59'");
                            filters = filters.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "PP.OWNER_ID");

                            //Query for DIPS prior to FM system
                            query = @"select PAT_ID as PatientID, WRITTEN_TS as xDate, CAST(PP.WRITER_ID as char(10)) as CareProviderID, CAST(PP.OWNER_ID as char(10)) as Signature, ATC_CODE as ATC, PREV_REIT as REIT, 
                            M.NAME as MedText, FORMAT as MedType, STR as Strength, PP.PACK_ID as PkID, MP_SIZE as PkSize, Pack_count as PkNum, PREV_POINT as RefCode, 
                            PREV_USAGE as DSSN, PREV_SHORTDOS as DSSNshort, PP.CONTACT_ID as ContactID, '     ' as Standing, 
                            Restrictions as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender   
                            from PREV_PRESCRIPTION PP INNER JOIN 
                            CONTACT C ON C.CONTACT_ID = PP.CONTACT_ID INNER JOIN 
                            MED_PACK MP ON MP.PACK_ID = PP.PACK_ID INNER JOIN
                            MED M ON M.MED_ID = MP.MED_ID " + filters + " AND (PREV_STAT = '-') ORDER BY PAT_ID, WRITTEN_TS";

                            extractdata = OleDBRelated.GetOleDbData(query, connOleDb);
                        }

                        // In mode 1 the Vision rows already sit in extractdata, and the FM step
                        // receives that table. In mode 2 no Vision query ran, so FM gets a fresh
                        // table.
                        if (fmMode == 1 || fmMode == 2)
                        {
                            if (fmMode == 2)
                            {
                                DataTable vision = new DataTable();
                                // Same column names as the output sheet, but xDate is typed
                                // DateTime, because the final loop casts xDate to DateTime.
                                vision.Columns.AddRange(new DataColumn[] {new DataColumn("xDate", typeof(DateTime)), new DataColumn("PatientID", typeof(string)),
                                                                new DataColumn("CareProviderID", typeof(string)), new DataColumn("Signature", typeof(string)),
                                                                new DataColumn("ATC", typeof(string)),new DataColumn("REIT", typeof(string)),
                                                                new DataColumn("MedText", typeof(string)),new DataColumn("MedType", typeof(string)),
                                                                new DataColumn("Strength", typeof(string)),new DataColumn("PkSize", typeof(string)),
                                                                new DataColumn("PkID", typeof(string)),new DataColumn("PkNum", typeof(string)),
                                                                new DataColumn("RefCode", typeof(string)),new DataColumn("DSSN", typeof(string)),
                                                                new DataColumn("DSSNshort", typeof(string)),new DataColumn("FormGroup", typeof(string)),
                                                                new DataColumn("Status", typeof(string)),new DataColumn("Standing", typeof(string)),
                                                                new DataColumn("ContactID", typeof(string)),new DataColumn("FNR", typeof(string)),
                                                                new DataColumn("Gender", typeof(string))});

                                query = FMNorway.GetQuery(PatientID, careproviderfilter, FromDate_fm, ToDate_fm);
                                // Whatever table GetFMdata returns replaces extractdata and
                                // becomes the source for the final copy loop.
                                extractdata = FMNorway.GetFMdata(vision, query);
                            }
                            else
                            {
                                query = FMNorway.GetQuery(PatientID, careproviderfilter, FromDate_fm, ToDate_fm);
                                // Same FM query, but the table holding the Vision rows goes in,
                                // and the returned table becomes extractdata.
                                extractdata = FMNorway.GetFMdata(extractdata, query);
                            }
                        }
                    }
                    else if (EPRsystem == EPRtypes.Winmed2)
                    {
                        // Follows the same Vision/FM date split as the Vision branch. Here,
                        // though, the raw CareProviderID fragment goes to FMNorway, and no user
                        // table is loaded.
                        TimeSpan ts = new TimeSpan(00, 23, 59, 59);
                        DateTime FromDate_vision = FromDate;
                        DateTime ToDate_vision = ToDate;
                        DateTime FromDate_fm = FromDate;
                        DateTime ToDate_fm = ToDate.Add(ts);

                        int fmMode = 0;//0=Vision,1=FMNorway+Vision,2=FMNorway
                        bool fmGood = FMNorway.FMDatabaseExists(PatientID, CareProviderID, FromDate_fm, ToDate_fm);
                        if (fmGood)
                        {
                            DateTime? firstdate = FMNorway.GetFirstFMDate();
                            if (firstdate != null)
                            {
                                System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name);
                                DateTime visionrelease = DateTime.Parse(firstdate.Value.ToString(), culture);
                                if (FromDate < visionrelease && ToDate < visionrelease)
                                {
                                    //Only use Vision (before release of FM in DIPS)
                                    fmMode = 0;
                                    FromDate_vision = FromDate;
                                    ToDate_vision = ToDate;
                                }
                                else if (FromDate >= visionrelease)
                                {
                                    //Only use FMNorway (after release of FM in DIPS)
                                    fmMode = 2;
                                    FromDate_fm = FromDate;
                                    ToDate_fm = ToDate.Add(ts);
                                }
                                else
                                {
                                    //Use both
                                    fmMode = 1;
                                    ToDate_vision = visionrelease;
                                    FromDate_fm = visionrelease;
                                }
                            }
                        }
                        // In mode 2 this block is skipped, and filters keeps its placeholder
                        // words.
                        if (fmMode == 0 || fmMode == 1)
                        {
                            if (connOleDb.State.Equals(ConnectionState.Closed))
                                connOleDb.Open();

                            // Dates are written inside braces as MM/dd/yyyy with the invariant
                            // culture, so the separator is always '/' whatever the machine
                            // culture. Unlike Infodoc and Vision, no time is added to the end
                            // date.
                            filters = filters.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate_vision.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate_vision.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                            filters = filters.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");

                            // One flat table supplies every field. ContactID is the constant -1,
                            // which the final loop turns into the string "-1".
                            query = @"SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, ATCNR as ATC, REIT, MEDIKAMENT as MedText, 
                            TYPE as MedType, STYRKE as Strength, VARENR as PkID, ANTALL as PkSize, ANTPK as PkNum, REFPUNKT as RefCode, DSSN, DSSNKORT as DSSNshort, 
                            FASTMED as Standing, -1 as ContactID, LMGRP as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender   
                            FROM Tbl00018 " + filters + " ORDER BY PASIENTID, DATO";

                            extractdata = OleDBRelated.GetOleDbData(query, connOleDb);
                        }

                        if (fmMode == 1 || fmMode == 2)
                        {
                            if (fmMode == 2)
                            {
                                DataTable vision = new DataTable();
                                vision.Columns.AddRange(new DataColumn[] {new DataColumn("xDate", typeof(DateTime)), new DataColumn("PatientID", typeof(string)),
                                                                new DataColumn("CareProviderID", typeof(string)), new DataColumn("Signature", typeof(string)),
                                                                new DataColumn("ATC", typeof(string)),new DataColumn("REIT", typeof(string)),
                                                                new DataColumn("MedText", typeof(string)),new DataColumn("MedType", typeof(string)),
                                                                new DataColumn("Strength", typeof(string)),new DataColumn("PkSize", typeof(string)),
                                                                new DataColumn("PkID", typeof(string)),new DataColumn("PkNum", typeof(string)),
                                                                new DataColumn("RefCode", typeof(string)),new DataColumn("DSSN", typeof(string)),
                                                                new DataColumn("DSSNshort", typeof(string)),new DataColumn("FormGroup", typeof(string)),
                                                                new DataColumn("Status", typeof(string)),new DataColumn("Standing", typeof(string)),
                                                                new DataColumn("ContactID", typeof(string)),new DataColumn("FNR", typeof(string)),
                                                                new DataColumn("Gender", typeof(string))});

                                query = FMNorway.GetQuery(PatientID, CareProviderID, FromDate_fm, ToDate_fm);
                                extractdata = FMNorway.GetFMdata(vision, query);
                            }
                            else
                            {
                                query = FMNorway.GetQuery(PatientID, CareProviderID, FromDate_fm, ToDate_fm);
                                extractdata = FMNorway.GetFMdata(extractdata, query);
                            }
                        }
                    }
                    else if (EPRsystem == EPRtypes.WinMed3)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed))
                            connOleDb.Open();

                        // The date column is named date, so it is written in brackets. Dates use
                        // yyyyMMdd, and the end date gets " 23:59:59".
                        filters = filters.Replace("DateField", "[date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                        filters = filters.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");

                        if (Argument == null)
                            Argument = "";
                        if (Argument != "")
                        {
                            // Argument is appended with its own leading connector. Its ATCcode
                            // token already matches the column name here.
                            filters = filters + Argument.Replace("ATCcode", "ATCcode");
                        }

                        // usersign fills CareProviderID and signature fills Signature. DSSN,
                        // DSSNshort, Standing, FormGroup and Status come back as empty strings.
                        query = @"SELECT patientId as PatientID, [date] as xDate, usersign as CareProviderID, signature as Signature, ATCcode as ATC, iter as REIT, MedName as MedText, 
                            [type] as MedType, Strength as Strength, medicineID as PkID, Number as PkSize, numberPacks as PkNum, RefPoint as RefCode, '' as DSSN, '' as DSSNshort, 
                            '' as Standing, contactId as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender  
                            FROM Prescriptions " + filters + " ORDER BY patientID, [date]";
                        extractdata = OleDBRelated.GetOleDbData(query, connOleDb);

                    }
                    else if (EPRsystem == EPRtypes.Opus)
                    {
                        if (connOleDb.State.Equals(ConnectionState.Closed))
                            connOleDb.Open();

                        // Journal uses Dato and User_ID. Dates are yyyyMMdd, and the end date gets
                        // " 23:59:59".
                        filters = filters.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                        filters = filters.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");

                        // The query already has a WHERE on Kode, so the filter's WHERE is turned
                        // into AND before it is appended. Only Opus returns a SepDate column
                        // (NULL), and the final copy loop never reads it.
                        query = @"SELECT PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, [USER_ID] as Signature, Tekst as MedText, 
                    '       ' as ATC, '' as REIT, '' as MedType, '' as Strength, '' as PkID, '' as PkSize, '' as PkNum, '' as RefCode, '' as DSSN, '' as DSSNshort, 
                    '' as Standing, '' as ContactID, '' as FormGroup, '' as Status, '0000000000000' as FNR, '0' as Gender, null as SepDate    
                    FROM Journal WHERE Kode='22200' " + filters.Replace("WHERE", "AND") + " ORDER BY PID, Dato";
                        extractdata = OleDBRelated.GetOleDbData(query, connOleDb);

                        // Two lookup sources for finding ATC codes in free text: a dictionary,
                        // searched first by GetATCcodeFromFEST, and a name array, tried by
                        // GetATCcodeFromMedicationName when the first lookup gives an empty or
                        // blank result.
                        Dictionary<string, string> atcdictionary = StringManipulation.BuildATCdictionary();
                        string[] arrpersonerblatc = StringManipulation.BuildATCodeArray();

                        // Clone copies the columns but no rows. Each journal note can expand into
                        // several rows here, one per word that has an ATC code, and notes with
                        // none drop out entirely.
                        DataTable results = extractdata.Clone();
                        foreach (DataRow row in extractdata.Rows)
                        {
                            if (row["MedText"] != System.DBNull.Value)
                            {
                                string cellcontent = row["MedText"].ToString();
                                // Only notes whose text begins exactly with "Resept:" are scanned.
                                // The text is split on spaces with empty entries removed, so
                                // "Resept:  A B" gives the words "Resept:", "A" and "B". The first
                                // word is looked up too.
                                if (cellcontent.StartsWith("Resept:"))
                                {
                                    string[] words = cellcontent.Split(new string[] { " " }, StringSplitOptions.RemoveEmptyEntries);
                                    for (int i = 0; i < words.Length; i++)
                                    {
                                        // A failure while looking up or copying one word is
                                        // swallowed, so only that word is skipped and the scan
                                        // moves on.
                                        try
                                        {
                                            string ATCcode = "";
                                            ATCcode = StringManipulation.GetATCcodeFromFEST(words[i], atcdictionary);
                                            if (ATCcode.Trim() == "")
                                                ATCcode = StringManipulation.GetATCcodeFromMedicationName(words[i], arrpersonerblatc);
                                            if (ATCcode != "")
                                            {
                                                bool add = true;
                                                // A word equal to "duraphat" (any case) is kept only
                                                // when the word before it starts with "resept" or
                                                // the word after it starts with "tann". For example,
                                                // "Resept: Duraphat" keeps it, because "resept:"
                                                // starts with "resept". At the first or last word,
                                                // the missing neighbour throws
                                                // IndexOutOfRangeException, which is caught and that
                                                // test just fails.
                                                if (words[i].ToLower() == "duraphat")
                                                {
                                                    add = false;
                                                    try
                                                    {
                                                        if (words[i - 1].ToLower().StartsWith("resept"))
                                                            add = true;
                                                    }
                                                    catch (Exception){}
                                                    try
                                                    {
                                                        if (words[i + 1].ToLower().StartsWith("tann"))
                                                            add = true;
                                                    }
                                                    catch (Exception){}
                                                }
                                                if (add)
                                                {
                                                    // The new row copies the note's fields and puts the
                                                    // matched word in MedText and its code in ATC.
                                                    // Several rows from one note therefore share the
                                                    // same patient, date and user.
                                                    DataRow toinsert = results.NewRow();
                                                    if (row["PatientID"] != System.DBNull.Value)
                                                        toinsert["PatientID"] = row["PatientID"].ToString().Trim();
                                                    if (row["xDate"] != System.DBNull.Value)
                                                        toinsert["xDate"] = row["xDate"];
                                                    toinsert["CareProviderID"] = row["CareProviderID"].ToString().Trim();
                                                    toinsert["Signature"] = row["Signature"].ToString().Trim();
                                                    toinsert["ATC"] = ATCcode;
                                                    toinsert["MedText"] = words[i];
                                                    toinsert["ContactID"] = row["ContactID"];
                                                    toinsert["REIT"] = row["REIT"];
                                                    toinsert["MedType"] = row["MedType"];
                                                    toinsert["Strength"] = row["Strength"];
                                                    toinsert["PkID"] = row["PkID"];
                                                    toinsert["PkSize"] = row["PkSize"];
                                                    toinsert["PkNum"] = row["PkNum"];
                                                    toinsert["RefCode"] = row["RefCode"];
                                                    toinsert["DSSN"] = row["DSSN"];
                                                    toinsert["DSSNshort"] = row["DSSNshort"];
                                                    toinsert["Standing"] = row["Standing"];
                                                    toinsert["ContactID"] = row["ContactID"];
                                                    toinsert["FormGroup"] = row["FormGroup"];
                                                    toinsert["Status"] = row["Status"];
                                                    toinsert["FNR"] = row["FNR"];
                                                    toinsert["Gender"] = row["Gender"];
                                                    toinsert["SepDate"] = row["SepDate"];
                                                    results.Rows.Add(toinsert);
                                                }
                                            }
                                        }
                                        catch (Exception) {}
                                    }
                                }
                            }
                        }
                        // From here on, Opus goes through the shared copy loop like the other
                        // systems.
                        extractdata = results;
                    }

                            // Shared final step for every branch. It reads each source column by
                            // name, so a branch missing a column, or an xDate that is not a
                            // DateTime, throws, and the catch rethrows the exception. Fields that
                            // are DBNull are skipped and stay DBNull in the output row.
                            foreach (DataRow row in extractdata.Rows)
                            {
                                try
                                {
                                    DataRow toinsert = extractsheet.NewRow();

                                    if (row["PatientID"] != System.DBNull.Value)
                                        toinsert["PatientID"] = row["PatientID"].ToString().Trim();
                                    if (row["xDate"] != System.DBNull.Value)
                                    {
                                        DateTime date = (DateTime)row["xDate"];
                                        // The output date is text in the form yyyyMMdd HH:mm:ss,
                                        // e.g. "20xx0105 14:30:00" style, with a 24-hour clock.
                                        toinsert["Date"] = date.ToString("yyyyMMdd HH:mm:ss");
                                    }
                                    if (row["CareProviderID"] != System.DBNull.Value)
                                        toinsert["CareProviderID"] = StringManipulation.OperatorIDtoInit(row["CareProviderID"].ToString().Trim(),userData);
                                    if (row["Signature"] != System.DBNull.Value)
                                        toinsert["Signature"] = StringManipulation.OperatorIDtoInit(row["Signature"].ToString().Trim(),userData);
                                    if (row["ATC"] != System.DBNull.Value)
                                        toinsert["ATC"] = row["ATC"].ToString().Trim();
                                    if (row["REIT"] != System.DBNull.Value)
                                        toinsert["REIT"] = row["REIT"].ToString().Trim();
                                    if (row["MedText"] != System.DBNull.Value)
                                        toinsert["MedText"] = row["MedText"].ToString().Trim();
                                    if (row["MedType"] != System.DBNull.Value)
                                        toinsert["MedType"] = row["MedType"].ToString().Trim();
                                    if (row["Strength"] != System.DBNull.Value)
                                        toinsert["Strength"] = row["Strength"].ToString().Trim();
                                    if (row["PkID"] != System.DBNull.Value)
                                        toinsert["PkID"] = row["PkID"].ToString().Trim();
                                    if (row["PkSize"] != System.DBNull.Value)
                                        toinsert["PkSize"] = row["PkSize"].ToString().Trim();
                                    if (row["PkNum"] != System.DBNull.Value)
                                        toinsert["PkNum"] = row["PkNum"].ToString().Trim();
                                    if (row["RefCode"] != System.DBNull.Value)
                                        toinsert["RefCode"] = row["RefCode"].ToString().Trim();
                                    if (row["DSSN"] != System.DBNull.Value)
                                        toinsert["DSSN"] = row["DSSN"].ToString().Trim();
                                    if (row["DSSNshort"] != System.DBNull.Value)
                                        toinsert["DSSNshort"] = row["DSSNshort"].ToString().Trim();
                                    if (row["Standing"] != System.DBNull.Value)
                                        toinsert["Standing"] = row["Standing"].ToString().Trim();
                                    if (row["FormGroup"] != System.DBNull.Value)
                                        toinsert["FormGroup"] = row["FormGroup"].ToString().Trim().Replace("1","A").Replace("2","B").Replace("3","C").Replace("4","F");
                                    if (row["Status"] != System.DBNull.Value)
                                        toinsert["Status"] = row["Status"].ToString().Trim();
                                    if (row["ContactID"] != System.DBNull.Value)
                                        toinsert["ContactID"] = row["ContactID"].ToString().Trim();
                                    if (row["FNR"] != System.DBNull.Value)
                                        toinsert["FNR"] = row["FNR"].ToString().Trim();
                                    if (row["Gender"] != System.DBNull.Value)
                                        toinsert["Gender"] = row["Gender"].ToString().Trim();

                                    extractsheet.Rows.Add(toinsert);
                                }
                                catch (Exception)
                                {
                                    throw;
                                }
                            }

                    // Returns the DataSet the caller passed in, which now holds the filled
                    // Prescription table.
                    return EPRtables;
              }
            catch (Exception) 
                {
                    throw;
                }
        }
    }
}

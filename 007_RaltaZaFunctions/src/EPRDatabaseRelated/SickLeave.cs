/*
 * Builds a "SickLeave" table of string columns in the caller's DataSet from the sick-leave records
 * of one of five EPR systems. A WHERE template holds the placeholder tokens DateField, FromDate,
 * ToDate, PatientID and CareProviderID, and each system's branch rewrites it into real column
 * names and date literals. Each branch runs a query whose columns are aliased to one shared shape
 * (PatientID, xDate, CareProviderID, Signature, DiagCode, DiagText, From/To/Percent sets and
 * ContactID) and stores the result in dtInfodoc. Infodoc rows are then reshaped by parsing their
 * period text and splitting their diagnosis text, while WinMed3 rows take their diagnosis data
 * from note records. A final shared loop turns every intermediate row into the string output, and
 * modal message boxes mark the progress.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Globalization;

using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;
using System.Windows.Forms;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class SickLeave
    {
        /// <summary>
        /// PatientID and CareProviderID are SQL condition fragments written with those neutral
        /// names, or empty for no filter; FromDate and ToDate bound the record date. Returns the
        /// same DataSet, now holding the SickLeave table. An exception raised outside the per-row
        /// loop propagates and leaves the already added table in place.
        /// </summary>
        public static DataSet GetSickLeaveData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // Each branch fills in this template. For example, PatientID "PatientID='7'" gives
                // "WHERE (DateField>=FromDate AND DateField<=ToDate) AND (PatientID='7')" before
                // the placeholders are substituted.
                string sqlWHERE = "WHERE (DateField>=FromDate AND DateField<=ToDate)";

                if (PatientID != "") sqlWHERE += " AND (" + PatientID + ")";
                if (CareProviderID != "") sqlWHERE += " AND (" + CareProviderID + ")";

                DataTable dtData = new DataTable();
                // Tables.Add throws if EPRtables already has a SickLeave table, so a DataSet can
                // be filled only once.
                dtData = EPRtables.Tables.Add("SickLeave");
                dtData.Columns.AddRange(new DataColumn[] {
                  new DataColumn("Date", typeof(string))
                , new DataColumn("PatientID", typeof(string))
                , new DataColumn("CareProviderID", typeof(string))
                , new DataColumn("Signature", typeof(string))
                , new DataColumn("DiagCode", typeof(string))
                , new DataColumn("DiagText", typeof(string))
                , new DataColumn("From1", typeof(string))
                , new DataColumn("To1", typeof(string))
                , new DataColumn("Percent1", typeof(string))
                , new DataColumn("From2", typeof(string))
                , new DataColumn("To2", typeof(string))
                , new DataColumn("Percent2", typeof(string))
                , new DataColumn("From3", typeof(string))
                , new DataColumn("To3", typeof(string))
                , new DataColumn("Percent3", typeof(string))
                , new DataColumn("ContactID", typeof(string))
              });

                string sqlString = "";
                DataTable dtInfodoc = new DataTable();
                // Only the SystemX and Vision branches load a user table; for the other systems,
                // OperatorIDtoInit in the final loop receives this empty table.
                DataTable dtUsers = new DataTable();

                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // Each branch opens the shared OleDb connection if it is closed and leaves it
                    // open, so closing it is up to the caller.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    sqlWHERE = sqlWHERE.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // ToDate gets a 23:59:59 time so that records stamped during the last day
                    // still match. The placeholder words are replaced anywhere in the string, so a
                    // caller fragment containing them is rewritten as well.
                    sqlWHERE = sqlWHERE.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    // The minEvent subquery picks, for each note, the lowest SysEvent id of type
                    // 64, so each sick-leave note is attributed to the user of that earliest
                    // event's session. The outer SysEventType=64 condition keeps only that event
                    // type. The note id from the ContactType join is exposed as ContactID, and the
                    // raw Diagnosis text is selected as both DiagCode and DiagText so the loop
                    // below can split it.
                    sqlString = @"SELECT ContactType.JouNotatId AS ContactID, IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JouHend.HendDatetm as xDate,
                        IDSYS.JouSickLeave.Type, IDSYS.JouSickLeave.Diagnosis as DiagCode, IDSYS.JouSickLeave.Diagnosis as DiagText, IDSYS.JouSickLeave.PeriodStartDate, IDSYS.JouSickLeave.type 
                        FROM IDSYS.JouSickLeave INNER JOIN
                        IDSYS.JOUNOTAT ON IDSYS.JOUNOTAT.JouNotatID = IDSYS.JouSickLeave.JouNotat_Id  INNER JOIN
                        IDSYS.JouHend ON IDSYS.JouHend.JouHendID = IDSYS.JOUNOTAT.JouHend_Id  INNER JOIN
                        IDSYS.JOUKART ON IDSYS.JOUKART.JourID = IDSYS.JouHend.Jou_Id INNER JOIN 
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
                        ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + sqlWHERE + " AND SysEventType=64" +
                        " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.JouHend.HendDatetm";


                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);

                    // oppretter temp tabell for å evt korrigere Diagnosedata som ikke har kommet med
                    DataTable dtTempInfodoc = dtInfodoc.Clone();
                    // legger til kolonner for tre opsjonelle sykmeldingsperioder
                    dtTempInfodoc.Columns.AddRange(new DataColumn[] {
                        new DataColumn("From1", typeof(DateTime))
                        , new DataColumn("To1", typeof(DateTime))
                        , new DataColumn("Percent1", typeof(string))
                        , new DataColumn("From2", typeof(DateTime))
                        , new DataColumn("To2", typeof(DateTime))
                        , new DataColumn("Percent2", typeof(string))
                        , new DataColumn("From3", typeof(DateTime))
                        , new DataColumn("To3", typeof(DateTime))
                        , new DataColumn("Percent3", typeof(string))
                    });

                    // The clone copies the query's columns without any rows. The added From/To
                    // columns are typed DateTime so the final loop can cast them, and swapping
                    // this table in for dtInfodoc afterwards lets that loop read the same column
                    // names as the other systems.
                    foreach (DataRow drInfodoc in dtInfodoc.Rows)
                    {
                        DataRow nyTempInfodocRad = dtTempInfodoc.NewRow();

                        List<DateTime> fraDatoListe = new List<DateTime>();
                        List<DateTime> tilDatoListe = new List<DateTime>();
                        List<string> prosentListe = new List<string>();

                        // hent sykmeldingsdaoene fra data

                        string typeData = drInfodoc["Type"].ToString().Trim();
                        if (typeData != "")
                        {
                            // Each CRLF-separated line of the Type text may describe one period. A
                            // line is skipped unless it has both a '-' and a ',', and of the
                            // remaining lines only those containing '%' are recorded. For a line
                            // shaped "d1-d2, 50 %", the part before the first comma is split at
                            // '-' into two dates parsed with Norwegian culture, and the part after
                            // it becomes " 50 %", which yields "50".
                            string[] data = drInfodoc["Type"].ToString().Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                            CultureInfo norwegian = CultureInfo.CreateSpecificCulture("nb-NO");

                            for (int i = 0; i < data.Length; i++)
                            {
                                if (!data[i].Contains("-") | !data[i].Contains(",")) continue;

                                string peridoData = data[i].Split(new char[] { ',' })[0];

                                // hvis del skal data registres
                                if (data[i].Contains("%"))
                                {
                                    string prosentData = data[i].Split(new char[] { ',' })[1];
                                    // Any text after a '/' is dropped, and a value mentioning
                                    // "Aktiv" is replaced by "100".
                                    if (prosentData.Contains("/"))
                                    {
                                        prosentData = prosentData.Split(new char[] { '/' })[0];
                                    }
                                    if (prosentData.Contains("Aktiv"))
                                    {
                                        prosentData = "100";
                                    }
                                    // A date that cannot be parsed throws FormatException, which
                                    // is not caught inside this loop and ends the whole method.
                                    DateTime fraDato = Convert.ToDateTime(peridoData.Split(new char[] { '-' })[0], norwegian);
                                    DateTime tilDato = Convert.ToDateTime(peridoData.Split(new char[] { '-' })[1], norwegian);
                                    string prosent = prosentData.Substring(0, prosentData.IndexOf("%")).Replace(" ", "");

                                    fraDatoListe.Add(fraDato);
                                    tilDatoListe.Add(tilDato);
                                    prosentListe.Add(prosent);
                                }
                            }
                        }

                        string kodeTegn = "";
                        string diagnoseTegn = "";

                        string diagTekst = drInfodoc["DiagText"].ToString().Trim();
                        if (diagTekst != "")
                        {
                            // The first word becomes DiagCode only if it is at least three
                            // characters long, starts with a letter and continues with digits
                            // only. "L03 Sore throat" gives code "L03" and text "Sore throat",
                            // while "Back pain" keeps the whole text with an empty code. Text with
                            // no space, or whose first word is shorter than three characters,
                            // leaves both values empty.
                            int charIndex = diagTekst.IndexOf(" ");

                            // lenger enn 3 tegn og har et mellomrom

                            if (charIndex >= 3)
                            {
                                // sjekk om Kode = første tekst

                                string kode = diagTekst.Substring(0, charIndex);
                                int charCount = 0;
                                bool gyldigKode = true;

                                foreach (char c in kode)
                                {
                                    if (charCount == 0 & Char.IsLetter(c)) { charCount++; continue; }
                                    if (charCount > 0 & Char.IsDigit(c)) { charCount++; continue; }
                                    gyldigKode = false; break;
                                }


                                if (gyldigKode)
                                {
                                    kodeTegn = kode;
                                    diagnoseTegn = diagTekst.Substring(charIndex).Trim();
                                }
                                else
                                {
                                    kodeTegn = "";
                                    diagnoseTegn = diagTekst;
                                }
                            }
                        }

                        nyTempInfodocRad["PatientID"] = drInfodoc["PatientID"].ToString().Trim();
                        nyTempInfodocRad["xDate"] = drInfodoc["xDate"];
                        nyTempInfodocRad["CareProviderID"] = drInfodoc["CareProviderID"].ToString().Trim();
                        nyTempInfodocRad["Signature"] = drInfodoc["Signature"].ToString().Trim();
                        nyTempInfodocRad["DiagCode"] = kodeTegn;
                        nyTempInfodocRad["DiagText"] = diagnoseTegn;

                        // kopierer opp alle data fra listen
                        if (fraDatoListe.Count == 1)
                        {
                            // Only the first three recorded periods are kept and any further lines
                            // are ignored; with no recorded period, the From/To/Percent cells stay
                            // DBNull.
                            nyTempInfodocRad["From1"] = fraDatoListe[0];
                            nyTempInfodocRad["To1"] = tilDatoListe[0];
                            nyTempInfodocRad["Percent1"] = prosentListe[0];
                        }
                        else if (fraDatoListe.Count == 2)
                        {
                            nyTempInfodocRad["From1"] = fraDatoListe[0];
                            nyTempInfodocRad["To1"] = tilDatoListe[0];
                            nyTempInfodocRad["Percent1"] = prosentListe[0];
                            nyTempInfodocRad["From2"] = fraDatoListe[1];
                            nyTempInfodocRad["To2"] = tilDatoListe[1];
                            nyTempInfodocRad["Percent2"] = prosentListe[1];
                        }
                        else if (fraDatoListe.Count > 2)
                        {
                            nyTempInfodocRad["From1"] = fraDatoListe[0];
                            nyTempInfodocRad["To1"] = tilDatoListe[0];
                            nyTempInfodocRad["Percent1"] = prosentListe[0];
                            nyTempInfodocRad["From2"] = fraDatoListe[1];
                            nyTempInfodocRad["To2"] = tilDatoListe[1];
                            nyTempInfodocRad["Percent2"] = prosentListe[1];
                            nyTempInfodocRad["From3"] = fraDatoListe[2];
                            nyTempInfodocRad["To3"] = tilDatoListe[2];
                            nyTempInfodocRad["Percent3"] = prosentListe[2];
                        }

                        dtTempInfodoc.Rows.Add(nyTempInfodocRad);
                    }

                    // Replaces the query result with the reshaped rows so the shared loop below
                    // reads them.
                    dtInfodoc = dtTempInfodoc.Copy();
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // This USERID/INIT table is passed to OperatorIDtoInit in the final loop for
                    // the CareProviderID and Signature values.
                    sqlString = @"Select USERID, INIT FROM BRUKERE";
                    dtUsers = OleDBRelated.GetOleDbData(sqlString, connOleDb);

                    // Dates use yyyy-MM-dd literals here. The CareProviderID filter is matched
                    // against INIT, while the CareProviderID output is taken from USERID.
                    sqlWHERE = sqlWHERE.Replace("DateField", "REGDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    sqlWHERE = sqlWHERE.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");

                    // SystemX returns no Percent1 column, so the final loop falls back to "100"
                    // for the first period.
                    sqlString = @"SELECT 
                    ID as PatientID, 
                    REGDATE as xDate, 
                    INIT as Signature, 
                    USERID as CareProviderID, 
                    E08_22_1 as DiagCode, 
                    E08_21_1 as DiagText, 
                    E08_28_1 as From1, 
                    E08_28_2 as To1, 
                    E08_41_A1 as From2, 
                    E08_41_A2 as To2, 
                    E08_41_A3 as Percent2, 
                    E08_41_B1 as From3, 
                    E08_41_B2 as To3, 
                    E08_41_B3 as Percent3,
                    '' as ContactID   
                    FROM SYKEMELD " + sqlWHERE + @" ORDER BY ID, REGDATE";

                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // hent signaturinitialer ut fra operatørnr
                    sqlString = @"Select USER_ID, USER_INITIALS FROM SYS_USER";
                    dtUsers = OleDBRelated.GetOleDbData(sqlString, connOleDb);

                    // The CareProviderID filter is matched against DC.OWNER_ID, which is output as
                    // Signature; the CareProviderID output comes from C.Writer_ID instead.
                    sqlWHERE = sqlWHERE.Replace("DateField", "IF1_WRITTEN_DATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    sqlWHERE = sqlWHERE.Replace("PatientID", "S.Pat_ID").Replace("CareProviderID", "DC.OWNER_ID");

                    // Each diagnosis linked through IF1_DIAGNOSIS joins as its own row, so a form
                    // with several diagnoses produces several output rows. Selected columns
                    // without the shared aliases are returned but never read by the final loop.
                    sqlString = @"select 
                             S.Pat_ID as PatientID, 
                             IF1_WRITTEN_DATE as xDate, 
                             IF1_PART_DIS_DATE as From1,
                             IF1_PART_DIS_TO_DATE as To1, 
                             IF1_PARTLYWORKFROMA as From2, 
                             IF1_PARTLYWORKPERCA as Percent2, 
                             IF1_PARTLYWORKTOA as To2, 
                             IF1_PARTLYWORKFROMB as From3, 
                             IF1_PARTLYWORKTOB as To3, 
                             IF1_PARTLYWORKPERCB as Percent3, 
                             IF1_ACTIVEFROM_DATE,   
                             DC.OWNER_ID as Signature, 
                             C.Writer_ID as CareProviderID, 
                             DC.CONTACT_ID as ContactID, 
                             IF1_FIRST_SICK_DATE, 
                             IF1_PART_DISABL_PERC as PROS, 
                             IF1_ACTIVETODATE as TILAKTIV, 
                             IF1_SEPERATETREATDAYS as BEHDAGER, 
                             IF1_FULL_WORK_DATE as FRISKD, 
                             DIAG_CODE as DiagCode, 
                             DIAG_NAME as DiagText   
                          from ILLFORM_1 I
                            INNER JOIN SICKLEAVE S ON S.SL_ID = I.SL_ID 
                            INNER JOIN IF1_DIAGNOSIS XID ON XID.IF1_ID = I.IF1_ID 
                            INNER JOIN DIAGCONT DC ON DC.DCONT_ID = XID.DCONT_ID 
                            INNER JOIN DIAGNOSIS D ON D.DIAG_ID = DC.DIAG_ID 
                            INNER JOIN CONTACT C ON C.Contact_ID = DC.Contact_ID " + sqlWHERE + " ORDER BY S.Pat_ID, IF1_WRITTEN_DATE";
                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Dates are formatted with the invariant culture inside braces, and ToDate
                    // gets no time part, unlike in the other branches.
                    sqlWHERE = sqlWHERE.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}");
                    sqlWHERE = sqlWHERE.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");

                    sqlString = @"SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, 
                                DIAG1 as DiagCode, BESKR1 as DiagText, 
                                HUFFRA as From1, HUFTIL as To1,  
                                DUFFRA as From2, DUFTIL as To2, DUFGRAD as Percent2,  
                                DUF2FRA as From3, DUF2TIL as To3, DUF2GRAD as Percent3, '' as ContactID   
                                FROM TBL00019 " + sqlWHERE + @" ORDER BY PASIENTID, DATO";

                    // TBL00019 supplies up to three periods, with no percent for the first one.
                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    sqlWHERE = sqlWHERE.Replace("PatientID", "patientId").Replace("CareProviderID", "[Signature]");
                    sqlWHERE = sqlWHERE.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    sqlString = @"SELECT patientId as PatientID, [Date] as xDate, Usersign as CareProviderID, [Signature] AS Signature, 
                                DIAGNOSE as DiagCode, '' as DiagText, 
                                FULLFROMDATE as From1, FULLTODATE as To1,  
                                PARTFROMDATE as From2, PARTTODATE as To2, PARTPERCENT as Percent2,  
                                null as From3, null as From3, null as Percent3,  
                                ContactId as ContactID FROM Sickleave " + sqlWHERE + @" ORDER BY PatientId, [Date], FullFromDate, PartFromdate";

                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);

                    // This second query's result replaces the first one. Its padded string
                    // literals make DiagCode and DiagText string columns that the note loop below
                    // writes into, and DISTINCT drops rows that are identical in every selected
                    // column.
                    sqlString = @"SELECT DISTINCT patientId as PatientID, [Date] as xDate, Usersign as CareProviderID, [Signature] AS Signature, 
                                '                              ' as DiagCode, 
                                '                                                                                              ' as DiagText, 
                                FULLFROMDATE as From1, FULLTODATE as To1,  
                                PARTFROMDATE as From2, PARTTODATE as To2, PARTPERCENT as Percent2,  
                                null as From3, null as From3, null as Percent3,  
                                ContactId as ContactID FROM Sickleave " + sqlWHERE + @" ORDER BY PatientId, [Date], FullFromDate, PartFromdate";

                    dtInfodoc = OleDBRelated.GetOleDbData(sqlString, connOleDb);
                    // MessageBox.Show is modal, so processing pauses here until the user closes
                    // the box.
                    MessageBox.Show("Hentet " + dtInfodoc.Rows.Count + " sykmeldinger");
                    // Clears the read-only flag and sets DiagText's MaxLength to 256 so that the
                    // assignments and appends in the note loop are accepted.
                    dtInfodoc.Columns["DiagCode"].ReadOnly = false;
                    dtInfodoc.Columns["DiagText"].ReadOnly = false;
                    dtInfodoc.Columns["DiagText"].MaxLength = 256;

                    int iCounter = 1;
                    string forrigeContactId = "";
                    foreach (DataRow drInfodoc in dtInfodoc.Rows)
                    {
                        if ( (drInfodoc["contactId"] != null))
                        {
                            string diagCode = "";
                            string contactId = drInfodoc["contactId"].ToString();
                            
                            // Single quotes in the contact id are doubled before it is placed in
                            // the LIKE literal. Descending refalias order puts MedicalCertificate
                            // rows before Diagnose rows, so DiagCode is already set when the
                            // Diagnose rows are matched against it.
                            sqlString = @"SELECT * FROM Datarow Where ContactID like '" + contactId.Replace("'", "''") + "' order by refalias desc ";
                            DataTable dtNotat = new DataTable();

                            dtNotat = OleDBRelated.GetOleDbData(sqlString, connOleDb);

                            foreach (DataRow drNotat in dtNotat.Rows)
                            {
                                // Each MedicalCertificate row overwrites DiagCode with its
                                // Diagnose tag value, spaces removed, so the last such row wins.
                                if (drNotat["refalias"].ToString() == "MedicalCertificate")
                                {
                                    if (drNotat["descr"] != null)
                                    {
                                        string diagnose = "";
                                        diagnose = StringManipulation.GetValueOfXMLtagInString(drNotat["descr"].ToString(), "Diagnose").Replace(" ", "");
                                        drInfodoc["DiagCode"] = diagnose;
                                    }
                                }
                                // forrigeContactId holds the contact id of the previous note row
                                // and is carried across outer rows too. A Diagnose row therefore
                                // counts only when the row before it had the same contact id, and
                                // the first note row of a contact is compared against the previous
                                // contact's last row.
                                if (drNotat["refalias"].ToString() == "Diagnose" & drNotat["contactId"].ToString() == forrigeContactId)
                                {
                                    if (drNotat["descr"] != null)
                                    {
                                        string kode = "";
                                        kode = StringManipulation.GetValueOfXMLtagInString(drNotat["descr"].ToString(), "diagnosecode").Replace(" ", "").ToUpper();
                                        // The diagnosis code is matched case-insensitively as a
                                        // substring of DiagCode. Each match appends its
                                        // description, spaces removed, plus ", " to DiagText,
                                        // which starts as the padded literal and is trimmed in the
                                        // final loop.
                                        if (drInfodoc["DiagCode"].ToString().ToUpper().Contains(kode) )
                                        {
                                            string diagTekst = "";
                                            diagTekst = StringManipulation.GetValueOfXMLtagInString(drNotat["descr"].ToString(), "diagnosedescription").Replace(" ", "");
                                            drInfodoc["DiagText"] += diagTekst + ", ";
                                        }
                                    }
                                }
                                forrigeContactId = drNotat["contactId"].ToString();
                            }
                            iCounter++;
                        }
                    }
                    
                }

                MessageBox.Show("Ferdig første bearbeiding");
                // Converts every intermediate row, from whichever branch ran, into the string
                // output. For an EPR system with no branch here, dtInfodoc has no rows and the
                // table stays empty.
                foreach (DataRow dr in dtInfodoc.Rows)
                {
                    // An exception while converting a row, such as a date column that is not a
                    // DateTime, is swallowed. Only that row is left out, and the loop goes on.
                    try
                    {
                        DataRow nyRad = dtData.NewRow();

                        if (dr["PatientID"] != DBNull.Value) nyRad["PatientID"] = dr["PatientID"].ToString().Trim();
                        if (dr["xDate"] != DBNull.Value)
                        {
                            // Dates become text in "yyyyMMdd HH:mm:ss" form.
                            DateTime myDateTime = (DateTime)dr["xDate"];
                            nyRad["Date"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                        }
                        if (dr["CareProviderID"] != DBNull.Value) nyRad["CareProviderID"] = StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), dtUsers);
                        if (dr["Signature"] != DBNull.Value) nyRad["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), dtUsers);
                        if (dr["DiagCode"] != DBNull.Value) nyRad["DiagCode"] = dr["DiagCode"].ToString().Trim();
                        if (dr["DiagText"] != DBNull.Value) nyRad["DiagText"] = dr["DiagText"].ToString().Trim();
                        if (dr["ContactID"] != DBNull.Value) nyRad["ContactID"] = dr["ContactID"].ToString().Trim();

                        // siste dato data
                        DateTime sisteDato = new DateTime(1900, 1, 1);
                        // Dates not later than the threshold above leave their cell empty. To and
                        // Percent values are read only when the matching From date is present.
                        if (dr["From1"] != DBNull.Value)
                        {
                            DateTime myDateTime = (DateTime)dr["From1"];
                            if (myDateTime > sisteDato) nyRad["From1"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");

                            if (dr["To1"] != DBNull.Value)
                            {
                                myDateTime = (DateTime)dr["To1"];
                                if (myDateTime > sisteDato) nyRad["To1"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                            }
                            // Only Infodoc rows carry a Percent1 column; for the other systems, or
                            // when the value is null, the first period is recorded as 100 percent.
                            if (dr.Table.Columns.Contains("Percent1") && dr["Percent1"] != DBNull.Value) nyRad["Percent1"] = dr["Percent1"].ToString().Trim();
                            else nyRad["Percent1"] = "100";
                        }
                        if (dr["From2"] != DBNull.Value)
                        {
                            DateTime myDateTime = (DateTime)dr["From2"];
                            if (myDateTime > sisteDato) nyRad["From2"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                            if (dr["To2"] != DBNull.Value)
                            {
                                myDateTime = (DateTime)dr["To2"];
                                if (myDateTime > sisteDato) nyRad["To2"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                            }
                            if (dr["Percent2"] != DBNull.Value) nyRad["Percent2"] = dr["Percent2"].ToString().Trim();
                        }
                        if (dr["From3"] != DBNull.Value)
                        {
                            DateTime myDateTime = (DateTime)dr["From3"];
                            if (myDateTime > sisteDato) nyRad["From3"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                            if (dr["To3"] != DBNull.Value)
                            {
                                myDateTime = (DateTime)dr["To3"];
                                if (myDateTime > sisteDato) nyRad["To3"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                            }
                            if (dr["Percent3"] != DBNull.Value) nyRad["Percent3"] = dr["Percent3"].ToString().Trim();
                        }

                        dtData.Rows.Add(nyRad);
                    }
                    catch (Exception ex)
                    {
                    }

                }
                // Like the earlier boxes, this modal box blocks until it is dismissed, and only
                // then is the DataSet returned.
                MessageBox.Show("Ferdig siste bearbeiding");
                return EPRtables;
            }
            catch (Exception Ex)
            {
                throw;
            }
        }


    }
}

/*
 * Builds a "SickLeave" table of string columns inside the caller's DataSet, reading from one of
 * several record systems chosen by EPRsystem. Each branch turns the placeholder WHERE template
 * into that system's column names and literal dates. It then runs its query through
 * OleDBRelated.GetOleDbData on the OLE DB connection, opening it first if it is closed, and yields
 * a raw table whose aliases share one set of names. The Infodoc branch also reshapes its rows in
 * memory, parsing free-text periods and splitting diagnoses into code and text. A final loop then
 * copies every raw row into the output table, mapping user IDs to initials through dtUsers and
 * formatting dates as text.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Collections.Generic;
using System.Windows.Forms;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class SickLeave
    {
        /// <summary>
        /// Returns the same DataSet that was passed in, now holding the added table. The DataSet
        /// must not already contain a table named SickLeave, because Tables.Add would throw.
        /// PatientID and CareProviderID are SQL condition fragments, not values: an empty string
        /// means no filter, and anything else is ANDed into the query once its placeholder words
        /// are swapped for real column names. If EPRsystem matches no branch, the added table stays
        /// empty.
        /// </summary>
        public static DataSet GetSickLeaveData(Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // DateField, FromDate and ToDate are placeholder words that each branch replaces
                // by plain text substitution over the whole string, so the caller's fragments are
                // rewritten too. Example: in the SystemX branch, a PatientID of "PatientID = '42'"
                // ends up as "(ID = '42')".
                string WhereString = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // The fragment is wrapped in parentheses so that an OR inside it stays within its
                // own AND term.
                if (PatientID != "") WhereString += " AND (" + PatientID + ")";
                if (CareProviderID != "") WhereString += " AND (" + CareProviderID + ")";

                // Create the data table
                DataTable dtEPRData = new DataTable();
                // Tables.Add both creates the table and registers it in EPRtables, replacing the
                // empty table made just above. Every column is a string, so dates end up stored as
                // formatted text.
                dtEPRData = EPRtables.Tables.Add("SickLeave");
                DataColumnCollection dtcolEPRData = dtEPRData.Columns;
                dtcolEPRData.AddRange(new DataColumn[] { 
					new DataColumn("Date", typeof(string)),
					new DataColumn("PatientID", typeof(string)),					
					new DataColumn("CareProviderID", typeof(string)), 
					new DataColumn("Signature", typeof(string)),
					new DataColumn("DiagCode", typeof(string)),
					new DataColumn("DiagText", typeof(string)),
					new DataColumn("From1", typeof(string)),
					new DataColumn("To1", typeof(string)),
					new DataColumn("Percent1", typeof(string)),
					new DataColumn("From2", typeof(string)),
					new DataColumn("To2", typeof(string)),
					new DataColumn("Percent2", typeof(string)),
					new DataColumn("From3", typeof(string)),
					new DataColumn("To3", typeof(string)),
					new DataColumn("Percent3", typeof(string)),
                    new DataColumn("ContactID", typeof(string))}
                );

                // Query to get content
                string strSQL = "";

                // Tables to use
                DataTable dtRaw = new DataTable();
                // Stays empty for branches that load no users, but it is still passed to
                // OperatorIDtoInit in the final loop.
                DataTable dtUsers = new DataTable();

                if (EPRsystem == Enumerations.EPRtypes.Infodoc)
                {
                    // The connection is opened only when it is Closed, and it is left open
                    // afterwards.
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    WhereString = WhereString.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // ToDate gets 23:59:59 appended so that records from anywhere on the last day
                    // pass the <= test. For example, 5 March 2020 yields '20200305 23:59:59'.
                    WhereString = WhereString.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Joins each sick-leave entry to its note, record and patient, and to the user
                    // behind that note's lowest-numbered event of type 64, so one user is picked
                    // per note. The contact-type join is outer, so rows without a match still
                    // appear with a null ContactID. Diagnosis is selected twice so the loop below
                    // can split it into code and text.
                    strSQL = @"SELECT ContactType.JouNotatId AS ContactID, IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JouHend.HendDatetm as xDate,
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
                        ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + WhereString + @" AND SysEventType=64 ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.JouHend.HendDatetm";
                    dtRaw = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                    // Clone copies only the schema. The period columns added below are typed
                    // DateTime so that the shared loop's direct DateTime casts work on them.
                    DataTable dtSickLeave = dtRaw.Clone();

                    DataColumnCollection dtcol = dtSickLeave.Columns;
                    dtcol.AddRange(new DataColumn[] { 
                        new DataColumn("From1", typeof(System.DateTime)),
                        new DataColumn("To1", typeof(System.DateTime)),
                        new DataColumn("Percent1", typeof(string)),
                        new DataColumn("From2", typeof(System.DateTime)),
                        new DataColumn("To2", typeof(System.DateTime)),
                        new DataColumn("Percent2", typeof(string)),
                        new DataColumn("From3", typeof(System.DateTime)),
                        new DataColumn("To3", typeof(System.DateTime)),
                        new DataColumn("Percent3", typeof(string))
                    }
                    );

                    // Fill the new sick leave data table
                    foreach (DataRow dtr in dtRaw.Rows)
                    {                        
                        // For each source row, the parsed periods are collected in three parallel
                        // lists that stay in step, with one entry per accepted line.
                        DataRow dtrNew = dtSickLeave.NewRow();
                        List<DateTime> fromDates = new List<DateTime>();
                        List<DateTime> toDates = new List<DateTime>();
                        List<string> percentages = new List<string>();

                        string sickLeaveList = dtr["Type"].ToString().Trim();
                        if (sickLeaveList != "")
                        {
                            // The Type text holds one period per line, separated by CRLF, and
                            // blank lines are dropped.
                            String[] sickLeaves = dtr["Type"].ToString().Split(new string[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                            // Dates are parsed with the nb-NO culture, which reads day.month.year
                            // forms such as 01.03.2020.
                            System.Globalization.CultureInfo cultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("nb-NO");

                            for (int i = 0; i < sickLeaves.Length; i++)
                            {
                                // Need a date and a percent (%)
                                if (sickLeaves[i].Contains("-") && sickLeaves[i].Contains(","))
                                {
                                    // The date range is the text before the first comma.
                                    string sickLeaveDates = sickLeaves[i].Split(',')[0];

                                    // Lines that have a hyphen and a comma but no % are skipped
                                    // and add no period.
                                    if (sickLeaves[i].Contains("%"))
                                    {
                                        // This is the percentage
                                        string sickLeavePercents = sickLeaves[i].Split(',')[1];

                                        // Only the text before a slash is kept.
                                        if (sickLeavePercents.Contains("/")) sickLeavePercents = sickLeavePercents.Split('/')[0];
                                        // Any percent text containing Aktiv is treated as 100
                                        // percent.
                                        if (sickLeavePercents.Contains("Aktiv")) sickLeavePercents = "100%";

                                        // The range is split on every hyphen and the first two
                                        // parts are used. A parse failure throws, and the
                                        // exception is passed on to the caller.
                                        DateTime fromDate = System.Convert.ToDateTime(sickLeaveDates.Split('-')[0], cultureInfo);
                                        DateTime toDate = System.Convert.ToDateTime(sickLeaveDates.Split('-')[1], cultureInfo);
                                        // Worked example: the line "01.03.2020-15.03.2020, 50 %"
                                        // gives a start of 1 March and an end of 15 March. Its
                                        // percent text " 50 %" is cut before the % sign and
                                        // stripped of spaces, leaving "50".
                                        string percentageLeave = sickLeavePercents.Substring(0, sickLeavePercents.IndexOf("%")).Replace(" ", "");

                                        fromDates.Add(fromDate);
                                        toDates.Add(toDate);
                                        percentages.Add(percentageLeave);
                                    }
                                }       
                            }
                        }

                        // This is the diagnosis discerned into 2 parts
                        string diagnosisCode = "";
                        string diagnosisText = "";

                        string strDiagnosis = dtr["DiagText"].ToString().Trim();
                        // The first space separates a possible code from the rest of the text.
                        int spaceIndex = strDiagnosis.IndexOf(" ");
                        // A code is only considered when the first word is at least three
                        // characters long. With no space (index -1) or a shorter first word, both
                        // parts stay empty, so the diagnosis text is dropped as well.
                        if (spaceIndex >= 3)
                        {
                            string diagnosisIn = strDiagnosis.Substring(0, spaceIndex);
							int index = 0;
							bool isDiagnosisCode = true;
                            // The first word counts as a code only if its first character is a
                            // letter and all the remaining characters are digits. So "A123 some
                            // text" gives code "A123" and text "some text", while "12AB some text"
                            // keeps the whole string as text.
                            foreach (char c in diagnosisIn)
                            {
								if (index == 0 & Char.IsLetter(c)) { }
								else if (index > 0 & Char.IsDigit(c)) { }
								else isDiagnosisCode = false;
								
								index++;
                            }
                            
							if (isDiagnosisCode)
							{
                                diagnosisCode = diagnosisIn;
                                diagnosisText = strDiagnosis.Substring(spaceIndex).Trim();
							}
							else
							{
								diagnosisCode = "";
								diagnosisText = strDiagnosis;
							}
                        }

                        dtrNew["PatientID"] = dtr["PatientID"].ToString().Trim();
						// The remaining columns come from the cloned schema, but ContactID is
						// never assigned here, so it stays DBNull for these rows.
						dtrNew["xDate"] = dtr["xDate"];
						dtrNew["CareProviderID"] = dtr["CareProviderID"].ToString().Trim();
						dtrNew["Signature"] = dtr["Signature"].ToString().Trim();
						dtrNew["DiagCode"] = diagnosisCode;
						dtrNew["DiagText"] = diagnosisText;

                        // At most three periods are kept and any extra ones are ignored. With
                        // none, the From, To and Percent columns stay DBNull, and the shared loop
                        // skips them.
                        if (fromDates.Count == 1)
                        {
                            dtrNew["From1"] = fromDates[0];
                            dtrNew["To1"] = toDates[0];
                            dtrNew["Percent1"] = percentages[0];
                        }
                        else if (fromDates.Count == 2)
                        {
                            dtrNew["From1"] = fromDates[0];
                            dtrNew["To1"] = toDates[0];
                            dtrNew["Percent1"] = percentages[0];
                            dtrNew["From2"] = fromDates[1];
                            dtrNew["To2"] = toDates[1];
                            dtrNew["Percent2"] = percentages[1];
                        }
                        else if (fromDates.Count > 2)
                        {
                            dtrNew["From1"] = fromDates[0];
                            dtrNew["To1"] = toDates[0];
                            dtrNew["Percent1"] = percentages[0];
                            dtrNew["From2"] = fromDates[1];
                            dtrNew["To2"] = toDates[1];
                            dtrNew["Percent2"] = percentages[1];
                            dtrNew["From3"] = fromDates[2];
                            dtrNew["To3"] = toDates[2];
                            dtrNew["Percent3"] = percentages[2];
                        }

                        // One reshaped row is added per raw row, even when no period or diagnosis
                        // could be parsed.
                        dtSickLeave.Rows.Add(dtrNew);
                    }

                    // The raw result is replaced with the reshaped table, so the shared loop below
                    // reads the parsed periods.
                    dtRaw = dtSickLeave.Copy();
                }
                else if (EPRsystem == Enumerations.EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    strSQL = "Select USERID, INIT FROM BRUKERE";
                    // This user list lets the final loop map USERID values to initials.
                    dtUsers = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    // Dates become literals such as '2020-03-05 23:59:59' for the upper bound.
                    WhereString = WhereString.Replace("DateField", "REGDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    WhereString = WhereString.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");
                    // No Percent1 is selected, so the shared loop sets Percent1 to 100 whenever
                    // From1 is present.
                    strSQL = @"SELECT 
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
                    FROM SYKEMELD " + WhereString + @" ORDER BY ID, REGDATE";
                    dtRaw = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
				else if (EPRsystem == Enumerations.EPRtypes.Vision)
				{
					if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    strSQL = "Select USER_ID, USER_INITIALS FROM SYS_USER";
					// The user list is loaded so that the final loop can translate IDs into
					// initials.
					dtUsers = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                    
					WhereString = WhereString.Replace("DateField", "IF1_WRITTEN_DATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    WhereString = WhereString.Replace("PatientID", "S.Pat_ID").Replace("CareProviderID", "DC.OWNER_ID");					
					// Percent1 is absent here too, so it defaults to 100. Several extra aliases,
					// such as PROS and FRISKD, are never read by the shared loop.
					strSQL = @"select 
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
                            INNER JOIN CONTACT C ON C.Contact_ID = DC.Contact_ID " + WhereString + " ORDER BY S.Pat_ID, IF1_WRITTEN_DATE";
					dtRaw = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
				}
                else if (EPRsystem == Enumerations.EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    // Dates become brace-delimited month/day/year literals in invariant culture,
                    // for example {03/05/2020]. Unlike the other branches, ToDate gets no
                    // end-of-day time here.
                    WhereString = WhereString.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    WhereString = WhereString.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    strSQL = @"SELECT PASIENTID as PatientID, DATO as xDate, SIGNATUR as CareProviderID, SIGNATUR AS Signature, 
                                DIAG1 as DiagCode, BESKR1 as DiagText, 
                                HUFFRA as From1, HUFTIL as To1,  
                                DUFFRA as From2, DUFTIL as To2, DUFGRAD as Percent2,  
                                DUF2FRA as From3, DUF2TIL as To3, DUF2GRAD as Percent3, '' as ContactID   
                                FROM TBL00019 " + WhereString + " ORDER BY PASIENTID, DATO";
                    dtRaw = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == Enumerations.EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    // Column names are bracketed here, so the CareProviderID placeholder turns
                    // into [Signature].
                    WhereString = WhereString.Replace("PatientID", "patientId").Replace("CareProviderID", "[Signature]");
                    WhereString = WhereString.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    strSQL = @"SELECT patientId as PatientID, [Date] as xDate, Usersign as CareProviderID, [Signature] AS Signature, 
                                DIAGNOSE as DiagCode, '' as DiagText, 
                                FULLFROMDATE as From1, FULLTODATE as To1,  
                                PARTFROMDATE as From2, PARTTODATE as To2, PARTPERCENT as Percent2,  
                                null as From3, null as From3, null as Percent3,  
                                ContactId as ContactID FROM Sickleave " + WhereString + " ORDER BY PatientId, [Date], FullFromDate, PartFromdate";
                    dtRaw = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }

                // This loop is shared by every branch. Each raw row must expose PatientID, xDate,
                // CareProviderID, Signature, DiagCode, DiagText, ContactID and From1 to From3,
                // plus the To and Percent columns wherever the code below reaches them. A missing
                // column throws.
                foreach (DataRow dtrRaw in dtRaw.Rows)
                {
                    DataRow dtrNew = dtEPRData.NewRow();
                    if (dtrRaw["PatientID"] != System.DBNull.Value) dtrNew["PatientID"] = dtrRaw["PatientID"].ToString().Trim();
                    if (dtrRaw["xDate"] != System.DBNull.Value)
                    {
                        // xDate must hold a DateTime, because it is cast directly. For example, 5
                        // March 2020 14:07 is stored as "20200305 14:07:00".
                        DateTime dtDate = (DateTime)dtrRaw["xDate"];
                        dtrNew["Date"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                    // Needs to change the username to initials
                    if (dtrRaw["CareProviderID"] != System.DBNull.Value) dtrNew["CareProviderID"] = Utilities.StringManipulation.OperatorIDtoInit(dtrRaw["CareProviderID"].ToString().Trim(), dtUsers);
					// Signature goes through the same ID-to-initials mapping against dtUsers.
					if (dtrRaw["Signature"] != System.DBNull.Value) dtrNew["Signature"] = Utilities.StringManipulation.OperatorIDtoInit(dtrRaw["Signature"].ToString().Trim(), dtUsers);
                    if (dtrRaw["DiagCode"] != System.DBNull.Value) dtrNew["DiagCode"] = dtrRaw["DiagCode"].ToString().Trim();
                    if (dtrRaw["DiagText"] != System.DBNull.Value) dtrNew["DiagText"] = dtrRaw["DiagText"].ToString().Trim();
					if (dtrRaw["ContactID"] != System.DBNull.Value) dtrNew["ContactID"] = dtrRaw["ContactID"].ToString().Trim();

                    // Dates on or before 1 January 1900 are treated as empty and left DBNull.
                    DateTime defaultDate = new DateTime(1900, 1, 1);
                    if (dtrRaw["From1"] != System.DBNull.Value) 
                    {
                        DateTime dtDate = (DateTime) dtrRaw["From1"];
                        if (dtDate > defaultDate) dtrNew["From1"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        // An end date is read only when its start date is non-null.
                        if (dtrRaw["To1"] != System.DBNull.Value)
                        {
                            dtDate = (DateTime) dtrRaw["To1"];
                            if (dtDate > defaultDate) dtrNew["To1"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        // Percent1 is taken only from raw tables that have that column, which here
                        // means the reshaped Infodoc table. Otherwise a non-null From1 sets the
                        // percent to 100, even when that From1 was dropped as too early.
                        if (dtrRaw.Table.Columns.Contains("Percent1") && dtrRaw["Percent1"] != System.DBNull.Value) dtrNew["Percent1"] = dtrRaw["Percent1"].ToString().Trim();
                        else dtrNew["Percent1"] = "100";
                    }
                    if (dtrRaw["From2"] != System.DBNull.Value) 
                    {
                        DateTime dtDate = (DateTime)dtrRaw["From2"];
                        if (dtDate > defaultDate) dtrNew["From2"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        if (dtrRaw["To2"] != System.DBNull.Value)
                        {
                            dtDate = (DateTime)dtrRaw["To2"];
                            if (dtDate > defaultDate) dtrNew["To2"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        if (dtrRaw["Percent2"] != System.DBNull.Value) dtrNew["Percent2"] = dtrRaw["Percent2"].ToString().Trim();
                    }
                    if (dtrRaw["From3"] != System.DBNull.Value) 
                    {
                        DateTime dtDate = (DateTime)dtrRaw["From3"];
                        if (dtDate > defaultDate) dtrNew["From3"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        if (dtrRaw["To3"] != System.DBNull.Value)
                        {
                            dtDate = (DateTime)dtrRaw["To3"];
                            if (dtDate > defaultDate) dtrNew["To3"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        if (dtrRaw["Percent3"] != System.DBNull.Value) dtrNew["Percent3"] = dtrRaw["Percent3"].ToString().Trim();
                    }
                    dtEPRData.Rows.Add(dtrNew);
                }
                // The new table is reachable as EPRtables.Tables["SickLeave"].
                return EPRtables;
            }
            catch (Exception)
            {
                // The exception is rethrown unchanged, keeping its original stack trace.
                throw;
            }
        }
    }
}

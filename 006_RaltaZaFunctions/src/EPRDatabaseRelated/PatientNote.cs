/*
 * Reads journal notes for a date range from one of several patient record databases and returns
 * them as rows of a uniform, all-string PatientNote table added to the caller's DataSet.
 * GetPatientNoteData builds a WHERE template from placeholder tokens, rewrites it into each
 * system's column names and date literal format, and runs that system's query over the OLE DB
 * connection. It then copies each result row into the shared column layout. Note text passes
 * through WashNote, which turns some systems' paragraph, line-break or RTF markup into
 * <BR>-separated text, and gains a chapter heading where one is present. For Infodoc and WinMed3,
 * adjacent rows of one patient with the same timestamp are merged into one output row, which
 * relies on the queries' ORDER BY keeping such rows together.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Holds no fields, so all working state lives in locals of GetPatientNoteData and in the
    /// connections and DataSet each caller passes in.
    /// </summary>
    public static class PatientNote
    {

        /// <summary>
        /// Get patient's journal note data.
        /// </summary>
        public static DataSet GetPatientNoteData(EPRtypes EPRsystem,
                                                    string PatientID,
                                                    string CareProviderID,
                                                    DateTime FromDate,
                                                    DateTime ToDate,
                                                    string Argument,
                                                    OleDbConnection connOleDb,
                                                    OdbcConnection connOdbc,
                                                    DataSet EPRtables)
        {

            try
            {
                // Create WHERE condition
                string whereCondition = "WHERE (DateField>=FromDate AND DateField<=ToDate)";

                // Add PatientID filter, if exists
                if (PatientID != "")
                {
                    // PatientID and CareProviderID are SQL filter fragments, not bare values, and
                    // are pasted in verbatim. Each branch below rewrites the words PatientID and
                    // CareProviderID into its own column names. A caller therefore writes, for
                    // example, PatientID='42', which becomes IDSYS.JouKart.RegKontaktID='42' for
                    // Infodoc or ID='42' for SystemX. An empty string adds no filter.
                    whereCondition += " AND (" + PatientID + ")";
                }
                if (CareProviderID != "")
                {
                    whereCondition += " AND (" + CareProviderID + ")";
                }


                //Create a new table
                DataTable PatientNoteTable = new DataTable();
                // Tables.Add attaches the new table to the caller's DataSet. A DataSet that
                // already holds a table named PatientNote makes this throw DuplicateNameException,
                // so each DataSet can be filled only once.
                PatientNoteTable = EPRtables.Tables.Add("PatientNote");
                DataColumnCollection columns = PatientNoteTable.Columns;

                // Define the columns
                DataColumn[] noteColumns = new DataColumn[7];
                // Every output column is a string, so the date is stored as yyyyMMdd HH:mm:ss
                // text, which still sorts chronologically as text.
                noteColumns[0] = new DataColumn("Date", typeof(string));
                noteColumns[1] = new DataColumn("PatientID", typeof(string));
                noteColumns[2] = new DataColumn("CareProviderID", typeof(string));
                noteColumns[3] = new DataColumn("Signature", typeof(string));
                noteColumns[4] = new DataColumn("Note", typeof(string));
                noteColumns[5] = new DataColumn("ChapterDef", typeof(string));
                noteColumns[6] = new DataColumn("ContactID", typeof(string));
                columns.AddRange(noteColumns);

                DataTable dt;
                DataTable dt2;
                // dt receives the query result and dt2 the user lookup table. Both start empty, so
                // an EPRsystem value that no branch handles yields an empty PatientNote table, and
                // every system except Vision passes an empty dt2 to OperatorIDtoInit.
                string Sql = "";
                dt = new DataTable();
                dt2 = new DataTable();

                //Infodoc
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // The connection is opened only when closed and is never closed in this
                    // method, so the caller keeps ownership of it. Every handled branch uses
                    // connOleDb.
                    if(connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    whereCondition = whereCondition.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // The ToDate bound gets 23:59:59 so notes from the whole last day qualify.
                    // FromDate 5 Mar 2020 and ToDate 7 Mar 2020 give HendDatetm>='20200305' AND
                    // HendDatetm<='20200307 23:59:59'.
                    whereCondition = whereCondition.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    // For each note, the minEvent subquery takes the lowest SysEventID among its
                    // type-64 events. Joining on it ties Signature and CareProviderID to the
                    // single user of that event. ContactID is the note id from the left-joined
                    // ContactType, so it is null when the note's contact has no type. Ordering by
                    // patient, note time and chapter SortPriority keeps a note's chapters adjacent
                    // and in chapter order for the merge loop.
                    Sql = @"SELECT IDSYS.JouChapterDefinition.Name as ChapterDef, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JOUKART.RegKontaktID as PatientID, 
                        IDSYS.JOUNOTAT.NotatDateTm AS xDate, IDSYS.JOUTEXT.tekst as Note, ContactType.JouNotatId AS ContactID FROM IDSYS.JOUTEXT  INNER JOIN
                        IDSYS.JouChaptersInDefinition ON IDSYS.JOUTEXT.JouChaptersInDefinition_Id=IDSYS.JouChaptersInDefinition.JouChaptersInDefinitionId  INNER JOIN
                        IDSYS.JouChapterDefinition ON IDSYS.JouChaptersInDefinition.JouChapterDefinition_Id=IDSYS.JouChapterDefinition.JouChapterDefinitionID  INNER JOIN
                        IDSYS.JOUNOTAT ON IDSYS.JOUTEXT.JouNotat_Id=IDSYS.JOUNOTAT.JouNotatId INNER JOIN
                        IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID  INNER JOIN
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
                        ) AS ContactType ON ContactType.JouNotatId = IDSYS.JOUNOTAT.JouNotatId " + whereCondition + " AND SysEventType=64 ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.JOUNOTAT.NotatDateTm, IDSYS.JouChapterDefinition.SortPriority";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);

                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Unlike the Infodoc, Vision, WinMed3 and Opus bounds, ToDate here carries no
                    // end-of-day time.
                    whereCondition = whereCondition.Replace("DateField", "NOTEDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    whereCondition = whereCondition.Replace("PatientID", "ID").Replace("CareProviderID", "DOCINIT");
                    // ContactID and ChapterDef are empty literals because the loop reads those
                    // columns from every system's rows. ACTIONS and EVALUATION exist only in this
                    // query and are appended to the note in the loop.
                    Sql = @"SELECT '' as ContactID, '' as ChapterDef, ID AS PatientID, NOTEDATE AS xDate, NOTE as Note, ACTIONS, EVALUATION, USERINIT AS CareProviderID, DOCINIT AS Signature 
                    FROM JOURD " + whereCondition + " ORDER BY ID, NOTEDATE";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // The user table is loaded first and passed as dt2 to OperatorIDtoInit for the
                    // CareProviderID and Signature columns.
                    Sql =  @"Select USER_ID, USER_INITIALS FROM SYS_USER";
                    dt2 = OleDBRelated.GetOleDbData(Sql, connOleDb);


                    whereCondition = whereCondition.Replace("DateField", "C.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    whereCondition = whereCondition.Replace("PatientID", "C.Pat_ID").Replace("CareProviderID", "C.OWNER_ID");
                    // NOTE, CONTACT and NOTE_BLOCK are joined through the WHERE clause, giving one
                    // output row per note block. There is no ORDER BY, which matters less because
                    // Vision rows are not merged.
                    Sql = @"SELECT C.PAT_ID as PatientID, C.CONT_TS as xDate, C.WRITER_ID as CareProviderID, C.OWNER_ID as Signature, 
                                    B.BLOCK_TXT as Note, C.Contact_ID as ContactID, '' as ChapterDef 
                                    FROM NOTE N, CONTACT C, NOTE_BLOCK B " + whereCondition + " AND (C.CONTACT_ID=N.CONTACT_ID) AND (B.NOTE_ID=N.NOTE_ID)";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);


                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if(connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Dates become {MM/dd/yyyy} literals formatted with the invariant culture, so
                    // the separator stays '/' whatever the machine's culture. For example, 5 Mar
                    // 2020 gives {03/05/2020}.
                    whereCondition = whereCondition.Replace("DateField", "NOTATDATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    whereCondition = whereCondition.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    Sql = @"SELECT '' as ContactID, '' as ChapterDef, PASIENTID as PatientID, NOTATDATO as xDate, SIGNATUR as CareProviderID, 
                    SIGNATUR AS Signature, NOTAT as Note   
                    FROM TBL00013 " + whereCondition + " ORDER BY PASIENTID, NOTATDATO";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);
                    
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if(connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    whereCondition = whereCondition.Replace("DateField", "noteDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereCondition = whereCondition.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    // keyword is mapped to ChapterDef, so each WinMed3 note gets a keyword heading
                    // in the loop.
                    Sql = @"SELECT contactId as ContactID, keyword as ChapterDef, patientId as PatientID, noteDate as xDate, usersign as CareProviderID, 
                    signature AS Signature, note as Note   
                    FROM JournalNote " + whereCondition + " ORDER BY patientId, notedate";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if(connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    whereCondition = whereCondition.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    whereCondition = whereCondition.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");
                    // Three selects are combined: journal entries named by ItemCode, the non-empty
                    // HealthProp field values of each patient's grouped Health record, and that
                    // record's free-text Notes under the fixed heading Helseskjemanotat. The
                    // Health subqueries reuse the filter with PID and Dato renamed to Health's
                    // columns, and WHERE becomes AND where the clause is appended to an existing
                    // condition. Text columns are converted to nvarchar(max) so the three branches
                    // share one type in the UNION. The extra Notes column is read only by the Opus
                    // branch of the loop.
                    Sql = @"SELECT  '' as ContactID, convert(nvarchar(max),FullName) as ChapterDef, PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, 
                    [USER_ID] AS Signature, convert(nvarchar(max),Tekst) as Note, '' as Notes
                    FROM Journal INNER JOIN ItemCode ON Journal.Kode=ItemCode.ItemCodeID " + whereCondition + @"
                    
                    UNION
                    
                    SELECT '' as ContactID, convert(nvarchar(max),FieldName) as ChapterDef, Patient_ID as PatientID, RegDate AS xDate,   
                    [USER_ID] as CareProviderID, [User_ID] as Signature, convert(nvarchar(max),PropNB) as Note, '' as Notes
                    FROM HealthProp
                    inner join HealthField on HealthProp.HealthField_ID=HealthField.HealthFieldID
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
						MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes
						from Health " + whereCondition.Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" GROUP BY Patient_ID) Health ON HealthProp.Health_ID=Health.HealthID
                    where len(PropNB)>0 " + whereCondition.Replace("WHERE", "AND").Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" 
                    
                    UNION
                    
                    SELECT '' as ContactID, 'Helseskjemanotat' as ChapterDef, Health.Patient_ID as PatientID, Health.RegDate AS xDate,   
                    Health.[USER_ID] as CareProviderID, Health.[User_ID] as Signature, '' as Note, Health.Notes 
                    FROM Health
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
						MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes
						from Health " + whereCondition.Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" GROUP BY Patient_ID) HealthMAX 
                        ON HealthMAX.HealthID=Health.HealthID " + whereCondition.Replace("PID", "Health.Patient_ID").Replace("Dato", "Health.RegDate") + @" 
                    ORDER BY PatientID, xDate";

                    dt = OleDBRelated.GetOleDbData(Sql, connOleDb);
                }

                // previousDate and previousPatientID hold the prior source row's key. pendingNote
                // holds the text gathered for the current key, and dr2 the output row built in the
                // previous iteration, which receives that text when the group closes. Only Infodoc
                // and WinMed3 use this merge state.
                DateTime previousDate = new DateTime();
                string previousPatientID = "";
                string pendingNote= "";
                int rowCount = 0;
                DataRow dr2 = null;

                foreach (DataRow dr in dt.Rows)
                {
                    DataRow dr1 = PatientNoteTable.NewRow();

                    // Stays DateTime.MinValue when the source date is null, so undated rows share
                    // that value as their key.
                    DateTime xDate = new DateTime();

                    if(dr["PatientID"] != System.DBNull.Value)
                        dr1["PatientID"] = dr["PatientID"].ToString().Trim();

                    if(dr["xDate"] != System.DBNull.Value)
                    {
                        xDate = (DateTime)dr["xDate"];
                        // Seeding the key from the first dated row stops it from comparing unequal
                        // to the default key. Otherwise the flush below would write to dr2 while
                        // it is still null.
                        if (rowCount == 0)
                        { previousDate = xDate; previousPatientID = dr["PatientID"].ToString(); }
                        dr1["Date"] = xDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                 
                    // OperatorIDtoInit receives dt2, which only the Vision branch fills.
                    if(dr["CareProviderID"] != System.DBNull.Value)
                        dr1["CareProviderID"] = StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), dt2);
                    
                    if(dr["Signature"] != System.DBNull.Value)
                        dr1["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), dt2);
                   

                    if(dr["ContactID"] != System.DBNull.Value)
                        dr1["ContactID"] = dr["ContactID"].ToString().Trim();

                    if(dr["ChapterDef"] != System.DBNull.Value)
                        dr1["ChapterDef"] = dr["ChapterDef"].ToString().Trim();


                    // Rows with a null Note are never added to the output for any system, though
                    // the tracking variables at the loop end are still updated. The Opus
                    // health-form branch selects '' as Note, so its rows pass this check.
                    if (dr["Note"] != System.DBNull.Value)
                    {
                        string TempString = dr["Note"].ToString().Trim();
                        //Wash HTML tags
                        TempString = WashNote(EPRsystem, TempString);


                        if (dr["ChapterDef"] != System.DBNull.Value)
                            if(dr["ChapterDef"].ToString().Trim() != "")
                                TempString = (dr["ChapterDef"].ToString().Trim() + ":<BR>" + WashNote(EPRsystem, TempString)).Replace("Anamnesis", "Anamnese").Replace("Findings", "Funn").Replace("Assessment", "Vurdering").Replace("UNKOWN", "Tiltak");


                        // SystemX keeps evaluation and actions in separate columns; they are
                        // appended under their own headings after the note.
                        if (EPRsystem == EPRtypes.SystemX)
                        {
                            if(dr["EVALUATION"] != System.DBNull.Value)
                            {
                                TempString = TempString + "<BR>Vurdering:<BR>" + WashNote(EPRsystem, dr["EVALUATION"].ToString());
                            }
                            if(dr["ACTIONS"] != System.DBNull.Value)
                            {
                                TempString = TempString + "<BR>Tiltak:<BR>" + WashNote(EPRsystem, dr["ACTIONS"].ToString());
                            }
                        }

                        // If there is more than one note at the same time, they are being concatenated into the row of their contact (dr2: the row before)
                        if (EPRsystem == EPRtypes.Infodoc || EPRsystem==EPRtypes.WinMed3)
                        {
                            // A group closes when the date or patient differs from the previous
                            // row, or at the last row. Trace rows A and B at 10:00 and C at 10:05
                            // for one patient: A and B only extend pendingNote to A<BR>B. C is
                            // last and has a new key, so B's row (dr2) gets A<BR>B and C's row is
                            // added with C. A merged row therefore carries the ContactID, chapter
                            // and signatures of its group's last row.
                            if (xDate != previousDate || dr["PatientID"].ToString() != previousPatientID || rowCount == dt.Rows.Count - 1)
                            {
                                if ((xDate != previousDate || dr["PatientID"].ToString() != previousPatientID) && rowCount == dt.Rows.Count - 1)
                                {
                                    // Replace makes one left-to-right pass, so <BR><BR> becomes
                                    // <BR>, while three breaks in a row become two.
                                    dr2["Note"] = pendingNote.Replace("<BR><BR>", "<BR>");
                                    PatientNoteTable.Rows.Add(dr2);
                                    dr1["Note"] = TempString.Replace("<BR><BR>", "<BR>");
                                    PatientNoteTable.Rows.Add(dr1);
                                }
                                else if (xDate == previousDate && dr["PatientID"].ToString() == previousPatientID && rowCount == dt.Rows.Count - 1)
                                {
                                    // The last row shares the open group's key, so it becomes that
                                    // group's row. A one-row result also lands here because the
                                    // first row seeds the key, and with pendingNote empty the note
                                    // is just TempString.
                                    dr1["Note"] = (pendingNote == "" ? TempString : pendingNote + "<BR>" + TempString).Replace("<BR><BR>", "<BR>");
                                    PatientNoteTable.Rows.Add(dr1);

                                }
                                else
                                {
                                    // The key changed before the last row: the previous group is
                                    // closed on dr2 and pendingNote is cleared, so the current
                                    // text starts the new group below.
                                    dr2["Note"] = pendingNote.Replace("<BR><BR>", "<BR>");
                                    PatientNoteTable.Rows.Add(dr2);
                                    pendingNote = "";
                                }
                            }

                            // Runs for every row of these two systems, including after a final-row
                            // flush, where the gathered text is no longer used.
                            if (pendingNote == "")
                            {
                                pendingNote = TempString;
                            }
                            else
                            {
                                pendingNote = pendingNote + "<BR>" + TempString;
                            }
                        }
                        else if (EPRsystem == EPRtypes.Opus)
                        {
                            if (dr["ChapterDef"] != null)
                            {
                                // Rows from the third UNION branch carry their text in Notes and
                                // become Helseskjemanotat: plus that text. If Notes is null their
                                // note stays empty, but the row is still added. Other Opus rows
                                // get TempString with every <BR> turned into a space, so
                                // Chapter:<BR>text becomes Chapter: text.
                                if (dr["ChapterDef"].ToString().ToLower() == "helseskjemanotat") 
                                {
                                    if (dr["Notes"] != System.DBNull.Value)
                                        dr1["Note"] = dr["ChapterDef"].ToString() + ":" + dr["Notes"].ToString();
                                }
                                else
                                    dr1["Note"] = TempString.Replace("<BR>", " ");
                            }

                            PatientNoteTable.Rows.Add(dr1);

                        }

                        else
                        {
                            // Vision, Winmed2 and SystemX give one output row per source row that
                            // has a note.
                            dr1["Note"] = TempString.Replace("<BR><BR>", "<BR>");
                            PatientNoteTable.Rows.Add(dr1);
                        }
                    }


                    // Updated for every source row, whether added or not. dr2 keeps this row so
                    // the next key change can fill it and add it.
                    previousDate = xDate;
                    previousPatientID = dr["PatientID"].ToString();
                    dr2 = dr1;
                    rowCount += 1;
                }


                // Returns the same DataSet instance that was passed in, now holding the
                // PatientNote table.
                return EPRtables;

            }
            catch (Exception)
            {
                // throw; rethrows with the original stack trace and leaves the connection in
                // whatever state the failed step left it.
                throw;
            }

        }


        /// <summary>
        /// Alters only WinMed3 and SystemX text; notes from the other systems come back unchanged.
        /// GetPatientNoteData calls it on the raw note, again on the chapter-prefixed text, and on
        /// SystemX's EVALUATION and ACTIONS.
        /// </summary>
        private static string WashNote(EPRtypes EPRsystem, string note)
        {

            if (EPRsystem == EPRtypes.WinMed3)
            {
                // <P>a</P><P>b</P> becomes a<BR>b<BR>. The caller's <BR><BR> replacement later
                // collapses doubled breaks.
                note = note.Replace("<P>", "");
                note = note.Replace("</P>", "<BR>");
                note = note.Replace("\r\n", "<BR>");
            }

            else if (EPRsystem == EPRtypes.SystemX)
            {
                // The RichTextBox parses the RTF in note, and its Text property gives the plain
                // text without RTF control words. This requires a reference to
                // System.Windows.Forms.
                System.Windows.Forms.RichTextBox rtb = new System.Windows.Forms.RichTextBox();
                rtb.Rtf = note;
                string Text = rtb.Text;

                //Convert line breaks
                note = Text.Replace("\r\n", "<BR>");
                note = Text.Replace("\n", "<BR>");
            }

            return note;
        }

    }
}

/*
 * Reads patient journal notes from one of several patient record databases over an OleDb
 * connection and copies them into a new "PatientNote" table of string columns, which is added to
 * the caller's DataSet. GetPatientNoteData starts from a shared WHERE template, rewrites its
 * placeholder words into the chosen system's column names and date literals, runs that system's
 * query, and then walks the result rows in order. Each row is normalised, and its note text passes
 * through WashNote, which turns system-specific markup into <BR> separators. For Infodoc and
 * WinMed3, consecutive rows with the same patient and date are merged into one note, so those
 * queries must return rows sorted by patient and time.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Windows.Forms;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;


namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class PatientNote
    {
        /// <summary>
        /// Returns the same EPRtables instance it was given, now holding the added "PatientNote"
        /// table. PatientID and CareProviderID are SQL condition fragments, not bare values: an
        /// empty string adds no filter. The connection is opened here when closed, and this method
        /// leaves it open.
        /// </summary>
        public static DataSet GetPatientNoteData(EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, 
            DataSet EPRtables)
        {
            try
            {
                // The words DateField, FromDate, ToDate, PatientID and CareProviderID are
                // placeholders. Each system branch swaps them with ordinal, case-sensitive Replace
                // calls, so the caller's fragments may use the same words to name columns.
                string CriteriaClause = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // The caller's text is wrapped in parentheses as is. For example, "PatientID='42'"
                // becomes "IDSYS.JouKart.RegKontaktID='42'" in the Infodoc branch.
                if (PatientID != "") CriteriaClause += " AND (" + PatientID + ")";
                if (CareProviderID != "") CriteriaClause += " AND (" + CareProviderID + ")";

                DataTable NotesTable = new DataTable();
                // Tables.Add(string) creates the table that is actually used, so the instance from
                // the line above is discarded. Adding fails with a DuplicateNameException if
                // EPRtables already has a "PatientNote" table.
                NotesTable = EPRtables.Tables.Add("PatientNote");
                NotesTable.Columns.AddRange(new DataColumn[] {
                        new DataColumn("Date", typeof(string)), 
                        new DataColumn("PatientID", typeof(string)),
                        new DataColumn("CareProviderID", typeof(string)),
                        new DataColumn("Signature", typeof(string)),
                        new DataColumn("Note", typeof(string)),
                        new DataColumn("ChapterDef", typeof(string)),
                        new DataColumn("ContactID", typeof(string)) });

                string SqlText = "";

                // Stays an empty table when EPRsystem matches none of the branches below. In that
                // case the loop adds nothing and an empty PatientNote table is returned.
                DataTable EPRData = new DataTable();
                // Only the Vision branch fills this table. For every other system,
                // OperatorIDtoInit receives it empty.
                DataTable OperatorTable = new DataTable();

                #region Infodoc
                
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // PatientID is swapped before DateField here. The end date gets " 23:59:59" so
                    // the whole last day is included.
                    CriteriaClause = CriteriaClause.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    CriteriaClause = CriteriaClause.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate",
                        "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Filtering is on the contact's HendDatetm, but the returned date is the
                    // note's NotatDateTm. The minEvent subquery keeps, per note, the lowest
                    // SysEventID of type 64, which is the session whose user becomes Signature and
                    // CareProviderID. The ORDER BY groups rows by patient and note time, which the
                    // merge loop relies on.
                    SqlText = @"SELECT IDSYS.JouChapterDefinition.Name as ChapterDef, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JOUKART.RegKontaktID as PatientID, 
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
                        ) AS ContactType ON ContactType.JouNotatId = IDSYS.JOUNOTAT.JouNotatId " + 
                        CriteriaClause + 
                        " AND SysEventType=64 ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.JOUNOTAT.NotatDateTm, IDSYS.JouChapterDefinition.SortPriority";
                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion

                #region SystemX
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // The end date has no time part, so it is compared as midnight of that day.
                    CriteriaClause = CriteriaClause.Replace("DateField", "NOTEDATE").Replace("FromDate",
                         "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    CriteriaClause = CriteriaClause.Replace("PatientID", "ID").Replace("CareProviderID", "DOCINIT");

                    // ACTIONS and EVALUATION are selected only here. The loop reads them only when
                    // EPRsystem is SystemX, so they are appended to the note there.
                    SqlText = @"SELECT '' as ContactID, '' as ChapterDef, ID AS PatientID, NOTEDATE AS xDate, NOTE as Note, ACTIONS, EVALUATION, USERINIT AS CareProviderID, DOCINIT AS Signature 
                    FROM JOURD " + CriteriaClause + " ORDER BY ID, NOTEDATE";

                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion

                #region Vision
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    SqlText = @"Select USER_ID, USER_INITIALS FROM SYS_USER";
                    // Loads the user ID to initials lookup that is passed to OperatorIDtoInit for
                    // this system.
                    OperatorTable = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);

                    CriteriaClause = CriteriaClause.Replace("DateField", "C.CONT_TS").Replace("FromDate",
                        "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    CriteriaClause = CriteriaClause.Replace("PatientID", "C.Pat_ID").Replace("CareProviderID", "C.OWNER_ID");
          
                    // NOTE, CONTACT and NOTE_BLOCK are joined through conditions after the
                    // criteria. There is no ORDER BY, and Vision rows are not merged, so each note
                    // block becomes its own output row.
                    SqlText = @"SELECT C.PAT_ID as PatientID, C.CONT_TS as xDate, C.WRITER_ID as CareProviderID, C.OWNER_ID as Signature, 
                                    B.BLOCK_TXT as Note, C.Contact_ID as ContactID, '' as ChapterDef 
                                    FROM NOTE N, CONTACT C, NOTE_BLOCK B " + CriteriaClause +
                                    " AND (C.CONTACT_ID=N.CONTACT_ID) AND (B.NOTE_ID=N.NOTE_ID)";

                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion
                
                #region Winmed2
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // Dates are written in a braced MM/dd/yyyy literal. InvariantCulture keeps the
                    // slash separators fixed whatever the machine's culture is.
                    CriteriaClause = CriteriaClause.Replace("DateField", "NOTATDATO").Replace("FromDate",
                        "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    CriteriaClause = CriteriaClause.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");

                    SqlText = @"SELECT '' as ContactID, '' as ChapterDef, PASIENTID as PatientID, NOTATDATO as xDate, SIGNATUR as CareProviderID, 
                    SIGNATUR AS Signature, NOTAT as Note   
                    FROM TBL00013 " + CriteriaClause + " ORDER BY PASIENTID, NOTATDATO";

                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion

                #region WinMed3
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    CriteriaClause = CriteriaClause.Replace("DateField", "noteDate").Replace("FromDate",
                        "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    CriteriaClause = CriteriaClause.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    
                    SqlText = @"SELECT contactId as ContactID, keyword as ChapterDef, patientId as PatientID, noteDate as xDate, usersign as CareProviderID, 
                    signature AS Signature, note as Note   
                    FROM JournalNote " + CriteriaClause + " ORDER BY patientId, notedate";
                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion

                #region DIPS Opus
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    // These placeholders become Journal's Dato and PID columns. The Health parts
                    // of the union below reuse this clause by renaming PID and Dato again.
                    CriteriaClause = CriteriaClause.Replace("DateField", "Dato").Replace("FromDate",
                        "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    CriteriaClause = CriteriaClause.Replace("PatientID", "PID").Replace("CareProviderID", "User_ID");

                    // Three sources are unioned: journal entries named by ItemCode, non-empty
                    // health-form fields, and a "Helseskjemanotat" row carrying Health.Notes. For
                    // the second part, Replace("WHERE", "AND") turns the clause into extra
                    // conditions after "where len(PropNB)>0". The MAX/GROUP BY subqueries keep one
                    // Health record per patient within the criteria.
                    SqlText = @"SELECT  '' as ContactID, convert(nvarchar(max),FullName) as ChapterDef, PID as PatientID, Dato as xDate, [USER_ID] as CareProviderID, 
                    [USER_ID] AS Signature, convert(nvarchar(max),Tekst) as Note, '' as Notes
                    FROM Journal INNER JOIN ItemCode ON Journal.Kode=ItemCode.ItemCodeID " + CriteriaClause + @"
                    
                    UNION
                    
                    SELECT '' as ContactID, convert(nvarchar(max),FieldName) as ChapterDef, Patient_ID as PatientID, RegDate AS xDate,   
                    [USER_ID] as CareProviderID, [User_ID] as Signature, convert(nvarchar(max),PropNB) as Note, '' as Notes
                    FROM HealthProp
                    inner join HealthField on HealthProp.HealthField_ID=HealthField.HealthFieldID
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
					    MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes
					    from Health " + CriteriaClause.Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" GROUP BY Patient_ID) Health ON HealthProp.Health_ID=Health.HealthID
                    where len(PropNB)>0 " + CriteriaClause.Replace("WHERE", "AND").Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" 
                    
                    UNION
                    
                    SELECT '' as ContactID, 'Helseskjemanotat' as ChapterDef, Health.Patient_ID as PatientID, Health.RegDate AS xDate,   
                    Health.[USER_ID] as CareProviderID, Health.[User_ID] as Signature, '' as Note, Health.Notes 
                    FROM Health
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
					    MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes
					    from Health " + CriteriaClause.Replace("PID", "Patient_ID").Replace("Dato", "RegDate") + @" GROUP BY Patient_ID) HealthMAX 
                        ON HealthMAX.HealthID=Health.HealthID " + CriteriaClause.Replace("PID", "Health.Patient_ID").Replace("Dato", "Health.RegDate") + @" 
                    ORDER BY PatientID, xDate";

                    EPRData = Utilities.OleDBRelated.GetOleDbData(SqlText, connOleDb);
                }
                #endregion

                // Together, previousDate, previousPatientID, pendingNote, RecordNo and lastRow
                // track the previous row, so Infodoc and WinMed3 notes can be held back and
                // merged.
                DateTime previousDate = new DateTime();
                previousDate = DateTime.MinValue;
                string previousPatientID = "";
                string pendingNote = "";
                int RecordNo = 0;
                // Holds a copy of the previous source row's values. A merged note is written into
                // this copy before it is added.
                DataRow lastRow = NotesTable.NewRow();

                foreach (DataRow EPRrow in EPRData.Rows)
                {
                    DataRow newRow = NotesTable.NewRow();
                    DateTime noteDate = new DateTime(); 

                    // The stored PatientID is trimmed. The comparisons below and previousPatientID
                    // use the untrimmed value.
                    if (!(EPRrow["PatientID"] == System.DBNull.Value)) newRow["PatientID"] = EPRrow["PatientID"].ToString().Trim();
                    if (!(EPRrow["xDate"] == System.DBNull.Value))
                    {
                        // The provider must return this column as a DateTime; any other type makes
                        // the cast throw. When xDate is DBNull, noteDate stays at
                        // DateTime.MinValue.
                        noteDate = (DateTime)EPRrow["xDate"];
                        // On the first record, previousDate is set to this row's date so the first
                        // row never counts as a date change. Only the patient check, against the
                        // initial "", can trigger there.
                        if (RecordNo == 0) previousDate = noteDate;

                        // Stored as text in "yyyyMMdd HH:mm:ss" form, so the time of day is kept
                        // alongside the date.
                        newRow["Date"] = noteDate.ToString("yyyyMMdd HH:mm:ss");
                    }
                    if (!(EPRrow["CareProviderID"] == System.DBNull.Value)) newRow["CareProviderID"] = Utilities.StringManipulation.OperatorIDtoInit(EPRrow["CareProviderID"].ToString().Trim(), OperatorTable);
                    if (!(EPRrow["Signature"] == System.DBNull.Value)) newRow["Signature"] = Utilities.StringManipulation.OperatorIDtoInit(EPRrow["Signature"].ToString().Trim(), OperatorTable);
                    if (!(EPRrow["ContactID"] == System.DBNull.Value)) newRow["ContactID"] = EPRrow["ContactID"].ToString().Trim();
                    if (!(EPRrow["ChapterDef"] == System.DBNull.Value)) newRow["ChapterDef"] = EPRrow["ChapterDef"].ToString().Trim();
                    // Rows whose Note is DBNull add no output row, but they still update
                    // previousDate, previousPatientID and lastRow below.
                    if (!(EPRrow["Note"] == System.DBNull.Value))
                    {
                        string Note = EPRrow["Note"].ToString().Trim();
                        Note = WashNote(EPRsystem, Note);
                        // A non-empty chapter name is put in front as a heading. English heading
                        // words inside the whole result are replaced with Norwegian ones, and
                        // "UNKOWN" becomes "Tiltak".
                        if (!(EPRrow["ChapterDef"] == System.DBNull.Value))
                            if (EPRrow["ChapterDef"].ToString().Trim() != "") Note = (EPRrow["ChapterDef"].ToString().Trim() + ":<BR>" + WashNote(EPRsystem, Note)).Replace("Anamnesis", "Anamnese").Replace("Findings", "Funn").Replace("Assessment", "Vurdering").Replace("UNKOWN", "Tiltak");

                        if (EPRsystem == EPRtypes.SystemX)
                        {
                            if (!(EPRrow["EVALUATION"] == System.DBNull.Value))
                            {
                                Note = Note + "<BR>Vurdering:<BR>" + WashNote(EPRsystem, EPRrow["EVALUATION"].ToString());
                            }
                            if (!(EPRrow["ACTIONS"] == System.DBNull.Value))
                            {
                                Note = Note + "<BR>Tiltak:<BR>" + WashNote(EPRsystem, EPRrow["ACTIONS"].ToString());
                            }
                        }
                        // Merging example with rows A(patient 1, date d1), B(1, d1) and C(1, d2).
                        // At A, the patient changed from "" and A is not the last row, so nothing
                        // is added and pendingNote becomes A. At B, nothing changed, so
                        // pendingNote becomes "A<BR>B". At C, the date changed and C is the last
                        // row: lastRow (B's values) is added with note "A<BR>B", then C is added
                        // with its own note.
                        if (EPRsystem == EPRtypes.Infodoc | EPRsystem == EPRtypes.WinMed3)
                        {
                            if (noteDate != previousDate | EPRrow["PatientID"].ToString() != previousPatientID | RecordNo == EPRData.Rows.Count - 1)
                            {
                                // Because | binds tighter than &&, this reads as (date or patient
                                // changed) and last row. Both the pending group and this last row
                                // are written out.
                                if (noteDate != previousDate | EPRrow["PatientID"].ToString() != previousPatientID && RecordNo == EPRData.Rows.Count - 1)
                                {
                                    // Replace does not re-scan its own output, so "<BR><BR><BR>"
                                    // becomes "<BR><BR>", not a single "<BR>".
                                    lastRow["Note"] = pendingNote.Replace("<BR><BR>", "<BR>");
                                    NotesTable.Rows.Add(lastRow);

                                    newRow["Note"] = Note.Replace("<BR><BR>", "<BR>");
                                    NotesTable.Rows.Add(newRow);
                                }
                                else if (noteDate == previousDate && EPRrow["PatientID"].ToString() == previousPatientID && RecordNo == EPRData.Rows.Count - 1)
                                {
                                    newRow["Note"] = (pendingNote + "<BR>" + Note).Replace("<BR><BR>", "<BR>");
                                    NotesTable.Rows.Add(newRow);
                                }
                                else
                                {
                                    // A change in the middle of the data flushes the previous
                                    // group using the copied lastRow. Nothing is flushed at
                                    // RecordNo 0 because no group exists yet.
                                    if (RecordNo > 0)
                                    {
                                        lastRow["Note"] = pendingNote.Replace("<BR><BR>", "<BR>");
                                        NotesTable.Rows.Add(lastRow);
                                    }
                                    pendingNote = "";
                                }
                            }
                            // Starts or extends the group. After a flush this row begins a new
                            // pendingNote.
                            if (pendingNote == "")
                            {
                                pendingNote = Note;
                            }
                            else
                            {
                                pendingNote = pendingNote + "<BR>" + Note;
                            }
                        }

                        #region Opus
                        else if (EPRsystem == EPRtypes.Opus)
                        {
                            if (EPRrow["ChapterDef"] != null)
                            {
                                // Rows of the "Helseskjemanotat" union part take their text from
                                // the Notes column, prefixed with the chapter name. If Notes is
                                // DBNull, the row is still added with an unset Note.
                                if (EPRrow["ChapterDef"].ToString().ToLower() == "helseskjemanotat")
                                {
                                    if (!(EPRrow["Notes"] == System.DBNull.Value)) newRow["Note"] = EPRrow["ChapterDef"].ToString() + ":" + EPRrow["Notes"].ToString();
                                }
                                else
                                {
                                    // Opus notes are flattened to one line by turning every <BR>
                                    // into a space.
                                    newRow["Note"] = Note.Replace("<BR>", " ");
                                }
                            }
                            
                            NotesTable.Rows.Add(newRow);
                        }
                        #endregion

                        else
                        {
                            newRow["Note"] = Note.Replace("<BR><BR>", "<BR>");
                            NotesTable.Rows.Add(newRow);
                        }
                    }
                    previousDate = noteDate;
                    previousPatientID = EPRrow["PatientID"].ToString();
                    // A fresh row receives a copy of newRow's values. newRow may already be in
                    // NotesTable, and adding the same DataRow to the table again would throw, so
                    // the copy is what a later flush adds.
                    lastRow = NotesTable.NewRow();
                    lastRow.ItemArray = newRow.ItemArray;
                    RecordNo++;
                }
                return EPRtables;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace. The caller sees the same exception, and
                // the PatientNote table stays in EPRtables holding whatever rows were added so
                // far.
                throw;
            }
        }

        /// <summary>
        /// Converts note markup into &lt;BR&gt;-separated text for WinMed3 and SystemX. Notes from
        /// the other systems are returned unchanged.
        /// </summary>
        private static string WashNote(EPRtypes EPRsystem, string note)
        {
            if (EPRsystem == EPRtypes.WinMed3)
            {
                // Paragraph starts are dropped and paragraph ends and line breaks become <BR>. For
                // example, "<P>a</P><P>b</P>" becomes "a<BR>b<BR>".
                note = note.Replace("<P>", "");
                note = note.Replace("</P>", "<BR>");
                note = note.Replace("\r\n", "<BR>");
            }
            else if (EPRsystem == EPRtypes.SystemX)
            {
                System.Windows.Forms.RichTextBox rt = new System.Windows.Forms.RichTextBox();
                // The SystemX note is treated as RTF. Setting Rtf on a RichTextBox throws an
                // ArgumentException when the text is not valid RTF, and that exception propagates
                // out of GetPatientNoteData.
                rt.Rtf = note;
                string s = rt.Text;
                note = s.Replace("\r\n", "<BR>");
                // Both assignments start from s, so the returned note is the plain text with every
                // "\n" turned into "<BR>".
                note = s.Replace("\n", "<BR>");
            }
            return note;
        }
    }
}

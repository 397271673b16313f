/*
 * Builds correspondence tables inside a caller-supplied DataSet, reading from one of several EPR
 * back ends chosen by EPRsystem. Each method follows the same path. It starts from a WHERE
 * template holding placeholder tokens and adds a named table of string columns to EPRtables. It
 * then swaps the tokens for the chosen system's column names and date-literal syntax and runs the
 * query through OleDBRelated.GetOleDbData. Last, it copies every source row into the new table,
 * turning the date into text and trimming values. Connections are opened when closed but never
 * closed here, so the caller owns their lifetime.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Text.RegularExpressions;


namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Holds only static methods with near-identical parameters. Each method adds one table to
    /// EPRtables and returns that same DataSet, so calls can be chained on one DataSet as long as
    /// every table name is added only once.
    /// </summary>
    public static class Correspondence
    {
        //fields from tables SYSUSER, JOUKART, JOUHEND, JOUNOTAT, JouCorrespondence
        //table CorrespondenceLog
        //Fields: Date, PatientID, CareProviderID, CorrType, ContactID, CorrID, Signature
        public static DataSet GetCorrespondenceLog(RaltaZa.Enumerations.EPRtypes EPRsystem, 
            string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, 
            OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // The catch below rethrows unchanged, so any database, cast or duplicate-name error
            // reaches the caller with its original stack trace.
            try
            {
                // DateField, FromDate and ToDate are plain text tokens, not SQL. Each system
                // branch rewrites them with string Replace into a real column expression and
                // quoted date literals before the WHERE clause is appended to a query.
                string StrWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // PatientID is expected to be a condition fragment, not a bare value. For example,
                // "PatientID=17" becomes " AND (PatientID=17)", and the branch's Replace later
                // turns the token into a column, e.g. "IDSYS.JOUKART.RegKontaktID=17". An empty
                // string adds no filter.
                if (PatientID != "")
                    StrWhere += " AND (" + PatientID + ")";
                // Same rule as the patient filter. The text "CareProviderID" inside the fragment
                // is later replaced by the system's signature or owner column.
                if (CareProviderID != "")
                    StrWhere += " AND (" + CareProviderID + ")";

                // The Add on the next line both creates the table and registers it in EPRtables
                // under "CorrespondenceLog". DataTableCollection.Add throws DuplicateNameException
                // if that name already exists, so this method can run only once per DataSet.
                DataTable TableDestination = new DataTable();

                //Table "CorrespondenceLog"
                TableDestination = EPRtables.Tables.Add("CorrespondenceLog");
                // Every destination column is a string, so dates, IDs and types are all stored as
                // text. Column order here does not depend on the order of the source query.
                TableDestination.Columns.AddRange(new DataColumn[] 
                    { new DataColumn("Date", typeof(String)),
                      new DataColumn("PatientID", typeof(String)),
                      new DataColumn("CareProviderID", typeof(String)),
                      new DataColumn("Signature", typeof(String)),
                      new DataColumn("CorrText", typeof(String)),
                      new DataColumn("CorrType", typeof(String)),
                      new DataColumn("ContactID", typeof(String)),
                      new DataColumn("CorrID", typeof(String))});

                // TableSource stays an empty table with no columns when EPRsystem matches no
                // branch, so the copy loop below then adds no rows.
                string SqlString = "";
                DataTable TableSource = new DataTable();
                // Stays empty for Infodoc, Winmed2 and WinMed3. OperatorIDtoInit still receives it
                // in the copy loop, together with each ID.
                DataTable TableOperators = new DataTable();

                // The branches compare EPRsystem against each enumeration value in turn. Only the
                // first match runs, and each builds its own dialect of SQL from the shared
                // StrWhere template.
                if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Infodoc)
                {
                    // Opened only when Closed. Other states, such as Open, are used as they are,
                    // and the connection is left open after the query.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // HendDatetm is converted to varchar with style 112 (yyyymmdd) and back to
                    // datetime, which drops the time of day. The upper bound gets " 23:59:59" so
                    // rows on the last day are still included. Both bounds are eight-digit
                    // yyyyMMdd strings.
                    StrWhere = StrWhere.Replace("DateField", "CONVERT(datetime,CONVERT(varchar,IDSYS.JouHend.HendDatetm,112),0)").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Because Replace works on the whole string, it also rewrites the tokens
                    // inside the caller's filter fragments. "PatientID" is replaced before
                    // "CareProviderID", and neither name contains the other.
                    StrWhere = StrWhere.Replace("PatientID", "IDSYS.JOUKART.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    // The minEvent subquery keeps, for each note, the lowest SYSEVENT id whose
                    // SysEventType is 64. The join then reaches SYSSESSION and SYSUSER from that
                    // one event, giving one signing user per note. ContactType is a left join, so
                    // notes without a matching InfContact remain and get a null ContactID. The
                    // trailing "AND SysEventType=64" is appended after StrWhere.
                    SqlString = "Select IDSYS.JOUKART.RegKontaktID as PatientID, IDSYS.SYSUSER.Signature AS Signature, IDSYS.SYSUSER.SysUserID AS CareProviderID, \r\n" +
                    "CONVERT(datetime,CONVERT(varchar,IDSYS.JouHend.HendDatetm,112),0) AS xDate, ContactType.JouNotatId AS ContactID, \r\n" +
                    "IDSYS.JouCorrespondence.JouCorrespondenceID as CorrID, IDSYS.JouCorrespondence.RecipientAdr as CorrText, IDSYS.JouCorrespondence.Reason, IDSYS.JouCorrespondence.Status as CorrType,\r\n" +
                    "IDSYS.JouCorrespondence.Title\r\n" +
                    "FROM IDSYS.JouCorrespondence INNER JOIN\r\n" +
                    "IDSYS.JOUNOTAT on IDSYS.JOUNOTAT.JouNotatID = IDSYS.JouCorrespondence.JouNotat_Id\r\n" +
                    "INNER JOIN IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id=IDSYS.JOUHEND.JouHendID\r\n" +
                    "INNER JOIN IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id=IDSYS.JOUKART.JourID \r\n" +
                    "INNER JOIN IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JOUNOTAT.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id\r\n" +
                    "INNER JOIN IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN \r\n" +
                    "( \r\n" +
                    "    SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN \r\n" +
                    "    IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN\r\n" +
                    "    IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN\r\n" +
                    "    IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID \r\n" +
                    "    WHERE SysEventType = 64 \r\n" +
                    "    GROUP BY IDSYS.JouNotat.JouNotatId \r\n" +
                    ") AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId\r\n" +
                    "INNER JOIN IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id=IDSYS.SYSSESSION.SysSessionId\r\n" +
                    "INNER JOIN IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id=IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN \r\n" +
                    "( \r\n" +
                    "    SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN \r\n" +
                    "    IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN \r\n" +
                    "    IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id \r\n" +
                    ") AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + StrWhere + " AND SysEventType=64";
                    // GetOleDbData returns the result as a DataTable whose column names are the
                    // SQL aliases. The copy loop reads those aliases, such as xDate and CorrText,
                    // by name.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.SystemX)
                {
                    //To get the myb communication
                    SqlString = "Select USERID, INIT FROM BRUKERE";
                    // Fills the USERID-to-INIT table that OperatorIDtoInit uses in the copy loop
                    // for both CareProviderID and Signature. This call happens before the
                    // connection-state check below.
                    TableOperators = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);

                    // The connection opened here serves the REFERRAL query and the PRTFORMS query
                    // that follows it.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // DATO is compared with date-only yyyy-MM-dd literals, with no 23:59:59 added
                    // to the upper bound, unlike the Infodoc, Vision and WinMed3 branches.
                    StrWhere = StrWhere.Replace("DateField", "DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    // Maps the filter tokens to REFERRAL's ID and INIT columns. The mapped text is
                    // reused, with further Replace calls, for the second query.
                    StrWhere = StrWhere.Replace("PatientID", "ID").Replace("CareProviderID", "INIT");
                    // Uses || for string concatenation and returns empty literals for ContactID
                    // and CorrID, so every alias the copy loop reads exists even though REFERRAL
                    // has no such data.
                    SqlString = "SELECT ID as PatientID,\r\n"
                    + "INIT as Signature,\r\n"
                    + "USERID as CareProviderID,\r\n"
                    + "TEMPLNAME as corrType,\r\n"
                    + "SPNAME || ', ' || SPTITLE as CorrText,\r\n"
                    + "DATO as xDate,\r\n"
                    + "'' as ContactID,\r\n"
                    + "'' as CorrID" + "\r\n"
                    + "FROM REFERRAL " + StrWhere;
                    // This first result becomes TableSource. The rows of the second query are
                    // appended to it below instead of being kept in a separate table.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);

                    //Get myb
                    StrWhere = StrWhere.Replace("DATO", "PRTDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    // At this point the date tokens have already been replaced by literals, so of
                    // the previous line's Replace calls only DATO to PRTDATE changes the text.
                    // INIT is then qualified as b.INIT so it names the BRUKERE column in the join
                    // below.
                    StrWhere = StrWhere.Replace("INIT", "b.INIT");
                    // PRTFORMS rows are joined to BRUKERE through PFDOC_ID = USERID to get the
                    // initials. The column aliases match the REFERRAL query so the rows can share
                    // one table.
                    SqlString = "SELECT a.ID as PatientID, \r\n"
                    + "b.INIT as Signature, \r\n"
                    + "a.USERID as CareProviderID, \r\n"
                    + "a.PRTDATE as xDate, a.TYPENAVN as corrType, \r\n"
                    + "a.NAVN as CorrText, \r\n"
                    + "'' as ContactID,\r\n"
                    + "'' as CorrID" + "\r\n"
                    + "FROM PRTFORMS a \r\n"
                    + "INNER JOIN BRUKERE b ON a.PFDOC_ID=b.USERID " + StrWhere;

                    // Runs with the rewritten StrWhere. Its rows are copied into TableSource one
                    // by one so the common copy loop treats them like REFERRAL rows.
                    DataTable Mybs = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                    //adding the Mybs to original table
                    foreach (DataRow r in Mybs.Rows)
                    {
                        // NewRow takes TableSource's schema, which comes from the REFERRAL query.
                        // Column lookup by name in a DataTable ignores case when there is no exact
                        // match, so "corrType" from either query resolves to the same column as
                        // "CorrType". A source DBNull is skipped, which leaves the new field as
                        // DBNull.
                        DataRow newRow = TableSource.NewRow();
                        //PatientID
                        if (r["PatientID"] != System.DBNull.Value)
                            newRow["PatientID"] = r["PatientID"];
                        //xDate                        
                        if (r["xDate"] != System.DBNull.Value)
                            newRow["xDate"] = r["xDate"];
                        //CareProviderID          
                        if (r["CareProviderID"] != System.DBNull.Value)
                            newRow["CareProviderID"] = r["CareProviderID"];
                        //Signature             
                        if (r["Signature"] != System.DBNull.Value)
                            newRow["Signature"] = r["Signature"];
                        //CorrText
                        if (r["CorrText"] != System.DBNull.Value)
                            newRow["CorrText"] = r["CorrText"].ToString().Trim();
                        //CorrType
                        if (r["CorrType"] != System.DBNull.Value)
                            newRow["CorrType"] = r["CorrType"].ToString().Trim();
                        //CorrID 
                        if (r["CorrID"] != System.DBNull.Value)
                            newRow["CorrID"] = r["CorrID"].ToString().Trim();
                        //ContactID
                        if (r["ContactID"] != System.DBNull.Value)
                            newRow["ContactID"] = r["ContactID"].ToString().Trim();

                        // Appended after all REFERRAL rows, so the combined table is not
                        // re-sorted. The copy loop below later converts the dates and IDs of these
                        // rows too.
                        TableSource.Rows.Add(newRow);
                    }
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Vision)
                {
                    // The Vision branch in this method uses the OleDb connection for both the user
                    // lookup and the main query.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    //To find correct initials
                    SqlString = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    // USER_ID and USER_INITIALS give OperatorIDtoInit the table it is called with
                    // for WRITER_ID and OWNER_ID values in the copy loop.
                    TableOperators = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                    // SL_TS is compared as-is, so the upper bound carries " 23:59:59" to include
                    // the whole last day. Bounds use yyyy-MM-dd.
                    StrWhere = StrWhere.Replace("DateField", "S.SL_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    // The caller's care-provider fragment filters on OWNER_ID, which is the column
                    // returned as Signature, not on WRITER_ID.
                    StrWhere = StrWhere.Replace("PatientID", "S.PAT_ID").Replace("CareProviderID", "S.OWNER_ID");
                    // Each log row is joined to its scheme and scheme type, and both joins are
                    // inner joins. Results are ordered by patient and timestamp, and that order
                    // carries through to the destination table.
                    SqlString = "SELECT S.PAT_ID as PatientID, S.SL_TS as xDate, S.WRITER_ID as CareProviderID, S.OWNER_ID as Signature, \r\n"
                    + "T.QBESCHEME_TYPE as CorrType, Q.QBESC_NAME as CorrText, S.CONTACT_ID as ContactID, S.SL_ID as CorrID " + "\r\n"
                    + "FROM SCHEMELOGG S \r\n"
                    + "INNER JOIN QBESCHEME Q ON S.QBESC_ID = Q.QBESC_ID \r\n"
                    + "INNER JOIN QBESCHEME_TYPE T ON T.QBEST_ID = Q.QBEST_ID " + StrWhere + " ORDER BY S.Pat_ID, S.SL_TS";
                    // In this branch CareProviderID holds WRITER_ID and Signature holds OWNER_ID,
                    // and both pass through OperatorIDtoInit during the copy.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Winmed2)
                {
                    // Winmed2 reads everything from the single table TBL00070 in this method.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Dates are written as curly-brace literals in month/day/year order.
                    // InvariantCulture keeps the "/" separator fixed whatever the current culture
                    // would use, and no time is appended to the upper bound.
                    StrWhere = StrWhere.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // Maps the filter tokens to PASIENTID and SIGNATUR, the same columns the query
                    // returns as PatientID and CareProviderID.
                    StrWhere = StrWhere.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    // SIGNATUR fills both CareProviderID and Signature, and ContactID is an empty
                    // literal so the copy loop finds the column.
                    SqlString = "SELECT PasientId as PatientID, Dato as xDate, Signatur as CareProviderID, Signatur as Signature, Tekst as CorrText, Type as CorrType, KORSPID as CorrID, \r\n"
                    + "'' as ContactID FROM TBL00070 " + StrWhere + " ORDER BY PASIENTID, DATO";
                    // TableOperators stays empty here, so OperatorIDtoInit receives an empty
                    // lookup table for every row.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.WinMed3)
                {
                    // WinMed3 reads from a Referral table over the OleDb connection.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Date is bracketed because it is used as a column name. Bounds are yyyyMMdd
                    // literals, with " 23:59:59" on the upper bound to include the last day.
                    StrWhere = StrWhere.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The care-provider filter uses the Signature column, while the CareProviderID
                    // value returned comes from usersign.
                    StrWhere = StrWhere.Replace("PatientID", "PatientId").Replace("CareProviderID", "Signature");
                    // Uses + for string concatenation. CorrID is an empty literal, and CorrText
                    // joins Destination and Reciever with a comma.
                    SqlString = "SELECT PatientId as PatientId, [Date] as xDate, usersign as CareProviderID, Signature as Signature, Destination +', ' + Reciever as CorrText, Type as CorrType, '' as CorrID, \r\n"
                    + "ContactId as ContactID FROM Referral " + StrWhere + " ORDER BY PatientId, [Date]";
                    // The copy loop below reads the alias PatientId as PatientID, because
                    // DataTable column lookup falls back to a case-insensitive match.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }

                //Fill our table with the rows from TableSource
                foreach (DataRow r in TableSource.Rows)
                {
                    // Each source row becomes one destination row. Null source fields are skipped,
                    // which leaves DBNull, and non-null text is trimmed. CareProviderID and
                    // Signature are passed through OperatorIDtoInit with the branch's
                    // TableOperators, which is empty for three of the systems.
                    DataRow newRow = TableDestination.NewRow();
                    //PatientID
                    if (r["PatientID"] != System.DBNull.Value)
                        newRow["PatientID"] = r["PatientID"].ToString().Trim();
                    //Date                        
                    if (r["xDate"] != System.DBNull.Value)
                    {
                        // This is an unboxing cast, so the provider must return xDate as DateTime.
                        // A string or other type in that column throws InvalidCastException.
                        DateTime Date = (DateTime)r["xDate"];
                        // Example: a value at 14:05:09 on some day becomes that day's eight
                        // digits, a space, then "14:05:09". The 24-hour HH keeps afternoon times
                        // unambiguous.
                        newRow["Date"] = Date.ToString("yyyyMMdd HH:mm:ss");
                    }
                    //CareProviderID          
                    if (r["CareProviderID"] != System.DBNull.Value)
                        newRow["CareProviderID"] = Functions.Utilities.StringManipulation.OperatorIDtoInit(r["CareProviderID"].ToString().Trim(), TableOperators);
                    //Signature             
                    if (r["Signature"] != System.DBNull.Value)
                        newRow["Signature"] = Functions.Utilities.StringManipulation.OperatorIDtoInit(r["Signature"].ToString().Trim(), TableOperators);
                    //CorrText
                    if (r["CorrText"] != System.DBNull.Value)
                        newRow["CorrText"] = r["CorrText"].ToString().Trim();
                    //CorrType
                    if (r["CorrType"] != System.DBNull.Value)
                        newRow["CorrType"] = r["CorrType"].ToString().Trim();
                    //CorrID 
                    if (r["CorrID"] != System.DBNull.Value)
                        newRow["CorrID"] = r["CorrID"].ToString().Trim();
                    //ContactID
                    if (r["ContactID"] != System.DBNull.Value)
                        newRow["ContactID"] = r["ContactID"].ToString().Trim();

                    // Rows are added in TableSource order, so the ORDER BY of each query, or
                    // REFERRAL-then-PRTFORMS for SystemX, decides the final order.
                    TableDestination.Rows.Add(newRow);
                }

                // The returned DataSet is the same instance passed in, now holding one more table.
                return EPRtables;
            }
            catch (System.Exception)
            {
                // Rethrows without wrapping. The partly filled table stays in EPRtables, because
                // it was added before the failure.
                throw;
            }
        }

        //table CorrespondenceReferral
        public static DataSet GetCorrespondenceReferral(
            RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument,
            OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // The structure matches GetCorrespondenceLog, but only the Winmed2 branch runs a
            // query. For every other system the table is created with its columns and no rows.
            try
            {
                // Uses the same token template as the other methods. Only the Winmed2 branch
                // replaces the tokens.
                string StrWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "")
                    StrWhere += " AND (" + PatientID + ")";
                if (CareProviderID != "")
                    StrWhere += " AND (" + CareProviderID + ")";

                // The next Add registers "CorrespondenceReferral" in EPRtables and throws
                // DuplicateNameException if that name is already there.
                DataTable TableDestination = new DataTable();

                //Table "CorrespondenceReferral"
                TableDestination = EPRtables.Tables.Add("CorrespondenceReferral");
                // The columns after CorrID hold the sections of a referral and are filled from
                // TBL00034 in the Winmed2 branch.
                TableDestination.Columns.AddRange(new DataColumn[] 
                    { new DataColumn("Date", typeof(String)),
                      new DataColumn("PatientID", typeof(String)),
                      new DataColumn("CareProviderID", typeof(String)),
                      new DataColumn("Signature", typeof(String)),
                      new DataColumn("CorrText", typeof(String)),
                      new DataColumn("CorrType", typeof(String)),
                      new DataColumn("CorrID", typeof(String)),
                      new DataColumn("Innledning", typeof(String)),
                      new DataColumn("Diagnose", typeof(String)),
                      new DataColumn("Utredning", typeof(String)),
                      new DataColumn("FamSos", typeof(String)),
                      new DataColumn("TidlSyk", typeof(String)),
                      new DataColumn("NatFunk", typeof(String)),
                      new DataColumn("Allergi", typeof(String)),
                      new DataColumn("Stimulant", typeof(String)),
                      new DataColumn("Aktuelt", typeof(String)),
                      new DataColumn("Medisiner", typeof(String)),
                      new DataColumn("Cave", typeof(String)),
                      new DataColumn("Fritekst", typeof(String)),
                      new DataColumn("Avslutt", typeof(String))
                });

                // TableSource keeps zero columns and zero rows unless the Winmed2 query runs, so
                // for other systems the copy loop never reads a column.
                string SqlString = "";
                DataTable TableSource = new DataTable();
                DataTable TableOperators = new DataTable();

                // The Infodoc, SystemX, Vision and WinMed3 branches only open a connection and run
                // no query.
                if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Vision)
                {
                    // This branch opens the ODBC connection, not the OleDb one, and then reads
                    // nothing from it.
                    if (connOdbc.State.Equals(ConnectionState.Closed))
                        connOdbc.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Winmed2)
                {
                    // Winmed2 joins the common correspondence table to its referral detail table.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Column names carry the alias a so they refer to TBL00070 in the join. Dates
                    // use curly-brace month/day/year literals built with InvariantCulture, and no
                    // time is added to the upper bound.
                    StrWhere = StrWhere.Replace("DateField", "a.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // The filter fragments are rewritten onto a.PASIENTID and a.SIGNATUR.
                    StrWhere = StrWhere.Replace("PatientID", "a.PASIENTID").Replace("CareProviderID", "a.SIGNATUR");
                    // The inner join on KORSPID = ID keeps only correspondence rows that have a
                    // matching TBL00034 record. The b columns are renamed to the destination
                    // column names so the copy loop can read them directly.
                    SqlString = "SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, \r\n"
                    + "a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.INLEDNING as Innledning, b.DIAGNOSE as Diagnose, b.UTREDNING as Utredning, \r\n"
                    + "b.FAMSOS as FamSos, b.TDLSYK as TidlSyk, b.NATFUNK as NatFunk, b.ALLERGI as Allergi, b.STIMULANT as Stimulant, b.AKTUELT as Aktuelt,\r\n"
                    + "b.MEDISINER as Medisiner, b.CAVE as Cave, b.FRITEKST as Fritekst, b.AVSLUTT as Avslutt \r\n"
                    + "FROM TBL00070 a INNER JOIN TBL00034 b ON a.KORSPID = b.ID " + StrWhere + " ORDER BY a.PASIENTID, a.DATO";
                    // The rows come back ordered by patient and date.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.WinMed3)
                {
                    // WinMed3 opens its connection but adds no rows to this table.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }

                //Fill our table with the rows from TableSource
                foreach (DataRow r in TableSource.Rows)
                {
                    // Apart from PatientID, the fields are copied with ToString and Trim and no
                    // null check. DBNull.ToString gives an empty string, so null text becomes ""
                    // instead of DBNull here.
                    DataRow newRow = TableDestination.NewRow();
                    //PatientID
                    if (r["PatientID"] != System.DBNull.Value)
                        newRow["PatientID"] = r["PatientID"].ToString().Trim();
                    //Date                        
                    DateTime Date = (DateTime)r["xDate"];
                    // xDate is unboxed to DateTime without a DBNull check, so a row with a null
                    // date throws InvalidCastException and the method rethrows. The format is
                    // "yyyyMMdd HH:mm:ss".
                    newRow["Date"] = Date.ToString("yyyyMMdd HH:mm:ss");
                    //CareProviderID                    
                    newRow["CareProviderID"] = r["CareProviderID"].ToString().Trim();
                    //Signature
                    newRow["Signature"] = r["Signature"].ToString().Trim();
                    //CorrText
                    newRow["CorrText"] = r["CorrText"].ToString().Trim();
                    //CorrType
                    newRow["CorrType"] = r["CorrType"].ToString().Trim();
                    //CorrID 
                    newRow["CorrID"] = r["CorrID"].ToString().Trim();
                    //Innledning
                    newRow["Innledning"] = r["Innledning"].ToString().Trim();
                    //Diagnose
                    newRow["Diagnose"] = r["Diagnose"].ToString().Trim();
                    //Utredning
                    newRow["Utredning"] = r["Utredning"].ToString().Trim();
                    //FamSos
                    newRow["FamSos"] = r["FamSos"].ToString().Trim();
                    //TidlSyk
                    newRow["TidlSyk"] = r["TidlSyk"].ToString().Trim();
                    //NatFunk
                    newRow["NatFunk"] = r["NatFunk"].ToString().Trim();
                    //Allergi
                    newRow["Allergi"] = r["Allergi"].ToString().Trim();
                    //Stimulant
                    newRow["Stimulant"] = r["Stimulant"].ToString().Trim();
                    //Aktuelt
                    newRow["Aktuelt"] = r["Aktuelt"].ToString().Trim();
                    //Medisiner
                    newRow["Medisiner"] = r["Medisiner"].ToString().Trim();
                    //Cave
                    newRow["Cave"] = r["Cave"].ToString().Trim();
                    //Fritekst
                    newRow["Fritekst"] = r["Fritekst"].ToString().Trim();
                    //Avslutt
                    newRow["Avslutt"] = r["Avslutt"].ToString().Trim();

                    // One destination row is added per joined source row.
                    TableDestination.Rows.Add(newRow);
                }

                // Returns the same DataSet, now holding a CorrespondenceReferral table.
                return EPRtables;
            }
            catch (System.Exception)
            {
                // Rethrown as is, with the partly filled table still in EPRtables.
                throw;
            }
        }

        //table CorrespondenceForm
        public static DataSet GetCorrespondenceForm(
            RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument,
            OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // Same structure as GetCorrespondenceReferral, but it reads form detail from TBL00084.
            // Only Winmed2 produces rows.
            try
            {
                // Uses the same token template, and only the Winmed2 branch replaces the tokens.
                string StrWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "")
                    StrWhere += " AND (" + PatientID + ")";
                if (CareProviderID != "")
                    StrWhere += " AND (" + CareProviderID + ")";

                // The next Add registers "CorrespondenceForm" and throws if the name already
                // exists in EPRtables.
                DataTable TableDestination = new DataTable();

                //Table "CorrespondenceForm"
                TableDestination = EPRtables.Tables.Add("CorrespondenceForm");
                // The columns after CorrID are filled from TBL00084 under the aliases used in the
                // Winmed2 query.
                TableDestination.Columns.AddRange(new DataColumn[] 
                    { new DataColumn("Date", typeof(String)),
                      new DataColumn("PatientID", typeof(String)),
                      new DataColumn("CareProviderID", typeof(String)),
                      new DataColumn("Signature", typeof(String)),
                      new DataColumn("CorrText", typeof(String)),
                      new DataColumn("CorrType", typeof(String)),
                      new DataColumn("CorrID", typeof(String)),
                      new DataColumn("Diagnose", typeof(String)),
                      new DataColumn("Aktuelt1", typeof(String)),
                      new DataColumn("Aktuelt2", typeof(String)),
                      new DataColumn("Tekst1", typeof(String)),
                      new DataColumn("Tekst2", typeof(String)),
                      new DataColumn("Tekst3", typeof(String)),
                      new DataColumn("Ferdig", typeof(String)),
                      new DataColumn("Diagnoser", typeof(String))
                });

                string SqlString = "";
                DataTable TableSource = new DataTable();
                DataTable TableOperators = new DataTable();

                // Only the Winmed2 branch below runs a query. The other branches only open a
                // connection.
                if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Vision)
                {
                    // Vision opens the ODBC connection here and reads nothing from it.
                    if (connOdbc.State.Equals(ConnectionState.Closed))
                        connOdbc.Open();
                   }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Winmed2)
                {
                    // Winmed2 joins TBL00070 to the form table.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Curly-brace month/day/year literals built with InvariantCulture, and no time
                    // part on the upper bound.
                    StrWhere = StrWhere.Replace("DateField", "a.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // Filter tokens map to the a-aliased patient and signature columns.
                    StrWhere = StrWhere.Replace("PatientID", "a.PASIENTID").Replace("CareProviderID", "a.SIGNATUR");
                    // TBL00084 AKTUELT and TEKST are renamed Aktuelt1 and Tekst1 to sit beside
                    // their numbered siblings. The inner join keeps only correspondence rows that
                    // have a form record.
                    SqlString = "SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, \r\n"
                    + "a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.DIAGNOSE as Diagnose, b.AKTUELT as Aktuelt1,\r\n"
                    + "b.AKTUELT2 as Aktuelt2, b.TEKST as Tekst1, b.TEKST2 as Tekst2, b.TEKST3 as Tekst3, b.FERDIG as Ferdig, b.DIAGNOSER as Diagnoser \r\n"
                    + "FROM TBL00070 a INNER JOIN TBL00084 b ON a.KORSPID = b.ID " + StrWhere + " ORDER BY a.PASIENTID, a.DATO";
                    // The rows come back ordered by patient and date.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.WinMed3)
                {
                    // WinMed3 opens its connection but runs no query here.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                  }

                //Fill our table with the rows from TableSource
                foreach (DataRow r in TableSource.Rows)
                {
                    // As in the referral table, non-ID fields use ToString and Trim, so DBNull
                    // becomes an empty string.
                    DataRow newRow = TableDestination.NewRow();
                    //PatientID
                    if (r["PatientID"] != System.DBNull.Value)
                        newRow["PatientID"] = r["PatientID"].ToString().Trim();
                    //Date                        
                    DateTime Date = (DateTime)r["xDate"];
                    // Unboxing cast: a null or non-DateTime xDate throws InvalidCastException.
                    newRow["Date"] = Date.ToString("yyyyMMdd HH:mm:ss");
                    //CareProviderID                    
                    newRow["CareProviderID"] = r["CareProviderID"].ToString().Trim();
                    //Signature
                    newRow["Signature"] = r["Signature"].ToString().Trim();
                    //CorrText
                    newRow["CorrText"] = r["CorrText"].ToString().Trim();
                    //CorrType
                    newRow["CorrType"] = r["CorrType"].ToString().Trim();
                    //CorrID 
                    newRow["CorrID"] = r["CorrID"].ToString().Trim();
                    //Diagnose
                    newRow["Diagnose"] = r["Diagnose"].ToString().Trim();
                    //Aktuelt1
                    newRow["Aktuelt1"] = r["Aktuelt1"].ToString().Trim();
                    //Aktuelt2
                    newRow["Aktuelt2"] = r["Aktuelt2"].ToString().Trim();
                    //Tekst1
                    newRow["Tekst1"] = r["Tekst1"].ToString().Trim();
                    //Tekst2
                    newRow["Tekst2"] = r["Tekst2"].ToString().Trim();
                    //Tekst3
                    newRow["Tekst3"] = r["Tekst3"].ToString().Trim();
                    //Ferdig
                    newRow["Ferdig"] = r["Ferdig"].ToString().Trim();
                    //Diagnoser
                    newRow["Diagnoser"] = r["Diagnoser"].ToString().Trim();

                    // One row is added per form record returned.
                    TableDestination.Rows.Add(newRow);
                }

                // Returns the same DataSet with CorrespondenceForm added.
                return EPRtables;
            }
            catch (System.Exception)
            {
                // Rethrown unchanged.
                throw;
            }
        }

        //table CorrespondenceLetter
        public static DataSet GetCorrespondenceLetter(
            RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate, string Argument,
            OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // Letter rows come from Vision, Winmed2 and WinMed3. Infodoc and SystemX only open the
            // connection.
            try
            {
                // Uses the same token template as the other methods, replaced per branch.
                string StrWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "")
                    StrWhere += " AND (" + PatientID + ")";
                if (CareProviderID != "")
                    StrWhere += " AND (" + CareProviderID + ")";

                // The next Add registers "CorrespondenceLetter" in EPRtables and throws if that
                // name is already present.
                DataTable TableDestination = new DataTable();

                //Table "CorrespondenceLetter"
                TableDestination = EPRtables.Tables.Add("CorrespondenceLetter");
                // Heading, Text, ContactID and CopyTo are filled where the source has them.
                // Otherwise the queries return empty literals under those aliases.
                TableDestination.Columns.AddRange(new DataColumn[] 
                    { new DataColumn("Date", typeof(String)),
                      new DataColumn("PatientID", typeof(String)),
                      new DataColumn("CareProviderID", typeof(String)),
                      new DataColumn("Signature", typeof(String)),
                      new DataColumn("CorrText", typeof(String)),
                      new DataColumn("CorrType", typeof(String)),
                      new DataColumn("CorrID", typeof(String)),
                      new DataColumn("Heading", typeof(String)),
                      new DataColumn("Text", typeof(String)),
                      new DataColumn("ContactID", typeof(String)),
                      new DataColumn("CopyTo", typeof(String))
                });

                string SqlString = "";
                DataTable TableSource = new DataTable();
                DataTable TableOperators = new DataTable();

                // Infodoc and SystemX only open the connection, leaving TableSource empty.
                if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Vision)
                {
                    // Unlike the Vision branches of the referral, form and inbound methods, this
                    // one uses the OleDb connection.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    //To find correct initials
                    SqlString = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    // The USER_ID to USER_INITIALS table is what OperatorIDtoInit receives for
                    // both ID columns in the copy loop.
                    TableOperators = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                    // WRITTEN_TS is the date column, with " 23:59:59" on the upper bound to
                    // include the last day.
                    StrWhere = StrWhere.Replace("DateField", "R.WRITTEN_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    // The patient filter goes to the contact and the care-provider filter to the
                    // correspondence owner.
                    StrWhere = StrWhere.Replace("PatientID", "N.PAT_ID").Replace("CareProviderID", "R.OWNER_ID");
                    // Contacts are joined to their correspondence, partners and type. Only
                    // CORRTYPE_ID values 5 to 11 are kept. A letter with several partners yields
                    // one row per partner, because CORR_PARTNER is joined one to many. The InBound
                    // column is selected but never copied.
                    SqlString = "SELECT N.PAT_ID as PatientID, R.WRITTEN_TS AS xDate, N.CONTACT_ID as ContactID, N.Writer_ID as CareProviderID, R.OWNER_ID as Signature,\r\n"
                    + "T.CORRTYPE_NAME as CorrType, C.COMMPART_NAME || ', ' || C.COMMPART_ATTENTION as CorrText, R.CORR_TXT as Text, \r\n"
                    + "CORRTYPE_INCOMING as InBound, R.CORR_ID as CorrID, '' as Heading, '' as CopyTo  \r\n"
                    + "FROM CONTACT N \r\n"
                    + "INNER JOIN CORRESPONDENCE R ON R.CONTACT_ID = N.CONTACT_ID \r\n"
                    + "INNER JOIN CORR_PARTNER P ON R.CORR_ID=P.CORR_ID \r\n"
                    + "INNER JOIN COMM_PARTNER C ON P.COMMPART_ID=C.COMMPART_ID \r\n"
                    + "INNER JOIN CORR_TYPE T ON T.CORRTYPE_ID=R.CORRTYPE_ID " + StrWhere + " AND R.CORRTYPE_ID IN(5,6,7,8,9,10,11) ORDER BY N.Pat_ID, R.WRITTEN_TS";
                    // The rows come back ordered by patient and timestamp.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Winmed2)
                {
                    // Winmed2 joins TBL00070 to TBL00072 for the letter heading, body and copy
                    // list.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Curly-brace month/day/year literals built with InvariantCulture, and no time
                    // part on the upper bound.
                    StrWhere = StrWhere.Replace("DateField", "a.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // Maps the filter tokens to a.PASIENTID and a.SIGNATUR.
                    StrWhere = StrWhere.Replace("PatientID", "a.PASIENTID").Replace("CareProviderID", "a.SIGNATUR");
                    // ContactID is an empty literal because this source has no contact link.
                    // KOPITIL becomes CopyTo.
                    SqlString = "SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, \r\n"
                    + "a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.HEADING as Heading, b.TEKST as Text,\r\n"
                    + "b.KOPITIL as CopyTo, '' as ContactID  \r\n"
                    + "FROM TBL00070 a INNER JOIN TBL00072 b ON a.KORSPID = b.ID " + StrWhere + " ORDER BY a.PASIENTID, a.DATO";

                    // Winmed2 leaves TableOperators empty, so OperatorIDtoInit gets an empty
                    // table.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.WinMed3)
                {
                    // WinMed3 takes its letters from the Referral table, the same table its log
                    // query reads.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Bracketed [Date] column with yyyyMMdd bounds and " 23:59:59" on the upper
                    // one.
                    StrWhere = StrWhere.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // Maps the filter tokens to patientId and Signature.
                    StrWhere = StrWhere.Replace("PatientID", "patientId").Replace("CareProviderID", "Signature");
                    // Heading repeats the Destination and Reciever text used for CorrText. CorrID,
                    // Text and CopyTo are empty literals.
                    SqlString = "SELECT patientId as PatientID, [Date] as xDate, Usersign as CareProviderID, Signature as Signature, Destination +', ' + Reciever as CorrText, Type as CorrType, Destination +', ' + Reciever as Heading, \r\n"
                    + "'' as CorrID, '' as Text, ContactId as ContactID, ''  as CopyTo FROM Referral " + StrWhere + " ORDER BY PatientId, [Date]";
                    // The rows come back ordered by patient and date.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }

                //Fill our table with the rows from TableSource
                foreach (DataRow r in TableSource.Rows)
                {
                    // Both IDs go through OperatorIDtoInit with the branch's operator table.
                    // CorrText is assigned as is, without ToString or Trim, so a DBNull source
                    // value stays DBNull. The other text fields turn null into "".
                    DataRow newRow = TableDestination.NewRow();
                    //PatientID
                    if (r["PatientID"] != System.DBNull.Value)
                        newRow["PatientID"] = r["PatientID"].ToString().Trim();
                    //Date                        
                    DateTime Date = (DateTime)r["xDate"];
                    // Before Text is stored, a regex removes brace groups of the form {\...} or
                    // {*\...} that hold no nested braces, then any remaining braces, then
                    // backslash control words with an optional signed number and one trailing
                    // space. That leaves mostly the plain text of RTF-style content.
                    newRow["Date"] = Date.ToString("yyyyMMdd HH:mm:ss");
                    //CareProviderID                    
                    newRow["CareProviderID"] = Functions.Utilities.StringManipulation.OperatorIDtoInit(r["CareProviderID"].ToString().Trim(), TableOperators);
                    //Signature     
                    newRow["Signature"] = Functions.Utilities.StringManipulation.OperatorIDtoInit(r["Signature"].ToString().Trim(), TableOperators);
                    //CorrText
                    newRow["CorrText"] = r["CorrText"];
                    //CorrType
                    newRow["CorrType"] = r["CorrType"].ToString().Trim();
                    //CorrID 
                    newRow["CorrID"] = r["CorrID"].ToString().Trim();
                    //Heading
                    newRow["Heading"] = r["Heading"].ToString().Trim();
                    //Text
                    newRow["Text"] = Regex.Replace(r["Text"].ToString(), @"\{\*?\\[^{}]+}|[{}]|\\\n?[A-Za-z]+\n?(?:-?\d+)?[ ]?", "");
                    //CopyTo
                    newRow["CopyTo"] = r["CopyTo"].ToString().Trim();
                    //ContactID
                    newRow["ContactID"] = r["ContactID"].ToString().Trim();

                    // One destination row is added per source row. For Vision that means one per
                    // correspondence partner.
                    TableDestination.Rows.Add(newRow);
                }

                // Returns the same DataSet with CorrespondenceLetter added.
                return EPRtables;
            }
            catch (System.Exception)
            {
                // Rethrown unchanged.
                throw;
            }
        }

        //table CorrespondenceInbound
        public static DataSet GetCorrespondenceInbound(
            RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID,
            DateTime FromDate, DateTime ToDate,
            OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // Takes no Argument parameter, unlike the other four methods. Only the Winmed2 branch
            // produces rows.
            try
            {
                // Uses the same token template, replaced only in the Winmed2 branch.
                string StrWhere = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "")
                    StrWhere += " AND (" + PatientID + ")";
                if (CareProviderID != "")
                    StrWhere += " AND (" + CareProviderID + ")";

                // The next Add registers "CorrespondenceInbound" and throws if the name already
                // exists.
                DataTable TableDestination = new DataTable();

                //Table "CorrespondenceInbound"
                TableDestination = EPRtables.Tables.Add("CorrespondenceInbound");
                // Tekst and KopiTil hold the letter body and copy list under the source's own
                // names, not the Text and CopyTo used by the letter table.
                TableDestination.Columns.AddRange(new DataColumn[] 
                    { new DataColumn("Date", typeof(String)),
                      new DataColumn("PatientID", typeof(String)),
                      new DataColumn("CareProviderID", typeof(String)),
                      new DataColumn("Signature", typeof(String)),
                      new DataColumn("CorrText", typeof(String)),
                      new DataColumn("CorrType", typeof(String)),
                      new DataColumn("CorrID", typeof(String)),
                      new DataColumn("Heading", typeof(String)),
                      new DataColumn("Tekst", typeof(String)),
                      new DataColumn("KopiTil", typeof(String))
                });

                string SqlString = "";
                DataTable TableSource = new DataTable();
                DataTable TableOperators = new DataTable();

                // The Infodoc, SystemX, Vision and WinMed3 branches only open a connection.
                if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Vision)
                {
                    // Vision opens the ODBC connection here and runs no query.
                    if (connOdbc.State.Equals(ConnectionState.Closed))
                        connOdbc.Open();
                 }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.Winmed2)
                {
                    // Winmed2 reads the same TBL00070 and TBL00072 join as the letter table.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // The tokens become unqualified DATO, with InvariantCulture curly-brace
                    // month/day/year literals.
                    StrWhere = StrWhere.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // The filter tokens become unqualified PASIENTID and SIGNATUR.
                    StrWhere = StrWhere.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    // The inner join on KORSPID = ID keeps only entries that have a TBL00072
                    // record, renamed to Heading, Tekst and KopiTil.
                    SqlString = "SELECT a.PASIENTID as PatientID, a.DATO as xDate, a.SIGNATUR as CareProviderID, a.SIGNATUR AS Signature, \r\n"
                    + "a.TEKST as CorrText, a.TYPE as CorrType, a.KORSPID as CorrID, b.HEADING as Heading, b.TEKST as Tekst,\r\n"
                    + "b.KOPITIL as KopiTil \r\n"
                    + "FROM TBL00070 a INNER JOIN TBL00072 b ON a.KORSPID = b.ID " + StrWhere + " ORDER BY PASIENTID, DATO";
                    // The rows come back ordered by patient and date.
                    TableSource = Functions.Utilities.OleDBRelated.GetOleDbData(SqlString, connOleDb);
                }
                else if (EPRsystem == RaltaZa.Enumerations.EPRtypes.WinMed3)
                {
                    // WinMed3 opens its connection only.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                }

                //Fill our table with the rows from TableSource
                foreach (DataRow r in TableSource.Rows)
                {
                    // Values are copied with ToString and Trim and no operator lookup, so SIGNATUR
                    // text is stored as it is for both ID columns.
                    DataRow newRow = TableDestination.NewRow();
                    //PatientID
                    if (r["PatientID"] != System.DBNull.Value)
                        newRow["PatientID"] = r["PatientID"].ToString().Trim();
                    //Date                        
                    DateTime Date = (DateTime)r["xDate"];
                    // Unboxing cast: a null or non-DateTime xDate throws InvalidCastException.
                    newRow["Date"] = Date.ToString("yyyyMMdd HH:mm:ss");
                    //CareProviderID                    
                    newRow["CareProviderID"] = r["CareProviderID"].ToString().Trim();
                    //Signature
                    newRow["Signature"] = r["Signature"].ToString().Trim();
                    //CorrText
                    newRow["CorrText"] = r["CorrText"].ToString().Trim();
                    //CorrType
                    newRow["CorrType"] = r["CorrType"].ToString().Trim();
                    //CorrID 
                    newRow["CorrID"] = r["CorrID"].ToString().Trim();
                    //Heading
                    newRow["Heading"] = r["Heading"].ToString().Trim();
                    //Text
                    newRow["Tekst"] = r["Tekst"].ToString().Trim();
                    //CopyTo
                    newRow["KopiTil"] = r["KopiTil"].ToString().Trim();

                    // One row is added per joined record.
                    TableDestination.Rows.Add(newRow);
                }

                // Returns the same DataSet with CorrespondenceInbound added.
                return EPRtables;
            }
            catch (System.Exception)
            {
                // Rethrown unchanged, with the partly filled table left in EPRtables.
                throw;
            }
        }
    }
}

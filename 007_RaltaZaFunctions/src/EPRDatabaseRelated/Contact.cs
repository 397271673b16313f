/*
 * Reads contact records from one of several electronic patient record databases and normalises
 * them into a common all-text table. GetContactData builds a WHERE clause from placeholder tokens.
 * The branch chosen by the record-system enum swaps those tokens for its own column names and date
 * literals and runs that system's query over the OLE DB connection. Every returned row is then
 * reshaped into a "Contact" table added to the caller's DataSet. The other two public methods call
 * it with a fresh DataSet and read that table back: one describes a single contact as a
 * '#'-separated string, the other builds a per-patient, per-day lookup of contact types.
 */
using System;
using System.Data;
using System.Windows.Forms;
using RaltaZa.Functions.Utilities;
using RaltaZa.Enumerations;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Collections.Generic;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class Contact
    {
        /// <summary>
        /// PatientID, CareProviderID and Argument are SQL condition fragments written against the
        /// tokens PatientID, CareProviderID and ContactID, not bare values; an empty string adds no
        /// condition. The dataset passed in is returned with the new Contact table added, and it
        /// must not already hold a table named Contact or Tables.Add throws. A record system that
        /// matches no branch runs no query and leaves that table empty.
        /// </summary>
        public static DataSet GetContactData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // DateField, FromDate and ToDate are placeholders that each branch replaces by
                // plain string substitution, and the caller's fragments go through the same
                // replacement. For example, PatientID = "PatientID='42'" appends AND
                // (PatientID='42'), which a branch then rewrites with its own patient column.
                string sqlFilter = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "") { sqlFilter += " AND (" + PatientID + ")"; }
                if (CareProviderID != "") { sqlFilter += " AND (" + CareProviderID + ")"; }
                // Argument is used only when it mentions ContactID and the system's branch maps
                // that token to a column; the other branches never replace ContactID, so for them
                // the criterion is dropped.
                if (Argument.IndexOf("ContactID") >= 0 && FiltersOnContactID(EPRsystem))
                {
                    sqlFilter += " AND (" + Argument + ")";
                }

                DataTable tblContact = new DataTable();
                tblContact = EPRtables.Tables.Add("Contact");
                // Every column is a string; Date holds text of the form yyyyMMdd HH:mm:ss, built
                // in the row loop below.
                tblContact.Columns.AddRange(new DataColumn[] { new DataColumn("Date", typeof(string)), new DataColumn("PatientID", typeof(string)), new DataColumn("CareProviderID", typeof(string)),
                    new DataColumn("Signature", typeof(string)), new DataColumn("ContactType", typeof(string)), new DataColumn("ContactID", typeof(string))});


                string sqlSelect = "";
                DataTable tblData = new DataTable();
                // Stays empty except in the branch that loads the user table, so OperatorIDtoInit
                // receives an empty table for every other system.
                DataTable tblOperatorIDs = new DataTable();

                if (EPRsystem == EPRtypes.Infodoc)
                {
                    // The connection is opened only when it is Closed and is left open afterwards;
                    // a connection in any other state is used as it is.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }
                    
                    // The patient token maps to RegKontaktID and the care-provider token to the
                    // user signature, so caller criteria compare against those columns. The end
                    // bound gets 23:59:59 so that contacts on the last day are included.
                    sqlFilter = sqlFilter.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                    sqlFilter = sqlFilter.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    sqlFilter = sqlFilter.Replace("ContactID", "IDSYS.JouNotat.JouNotatId"); 

                    // The minEvent subquery keeps, for each note, the lowest SysEventID among its
                    // events of type 64. Joining on it gives one row per note, attributed to the
                    // user whose session logged that event. The contact type comes from a left
                    // join, so notes without one still appear with an empty type. CONVERT style
                    // 114 cut to five characters yields hh:mi, and hour and minute are taken from
                    // it by position.
                    sqlSelect = @"SELECT IDSYS.JouKart.RegKontaktID AS PatientID, IDSYS.JouHend.HendDatetm AS xDate, 
                                SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 1, 2) AS xHour, 
                                SUBSTRING(CONVERT(VARCHAR(5),IDSYS.JouHend.HendDatetm,114), 4, 2) AS xMinute, 
                                IDSYS.JouNotat.JouNotatId AS ContactID,
                                IDSYS.SYSUSER.Signature, IDSYS.SYSUSER.Signature as CareProviderID, ISNULL(ContactType.Name, '') AS ContactType FROM IDSYS.JouNotat INNER JOIN 
                                IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                                IDSYS.JouKart ON IDSYS.JouKart.Jourid = IDSYS.JouNotat.Jou_Id INNER JOIN
                                IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN 
                                IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN 
                                ( 
                                    SELECT IDSYS.JouNotat.JouNotatId, MIN(IDSYS.SYSEVENT.SySEventID) AS SysEventID FROM IDSYS.JouNotat INNER JOIN 
                                    IDSYS.JouHend ON IDSYS.JouNotat.JouHend_Id = IDSYS.JouHend.JouHendID INNER JOIN
                                    IDSYS.SYSEVENTLINK ON IDSYS.JouNotat.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id AND IDSYS.JouNotat.System_Id = IDSYS.SYSEVENTLINK.EventSystem_Id INNER JOIN
                                    IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID 
                                    WHERE SysEventType = 64 
                                    GROUP BY IDSYS.JouNotat.JouNotatId 
                                ) AS minEvent ON IDSYS.SYSEVENT.SysEventID=minEvent.SysEventID AND IDSYS.JouNotat.JouNotatId = minEvent.JouNotatId INNER JOIN 
                                IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID INNER JOIN 
                                IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID LEFT OUTER JOIN 
                                ( 
                                    SELECT DISTINCT IDSYS.JouNotat.JouNotatId, IDSYS.InfContact.Name FROM IDSYS.InfContact INNER JOIN 
                                    IDSYS.JouHend ON IDSYS.InfContact.InfContactID = IDSYS.JouHend.ConsType_InfContact_Id INNER JOIN 
                                    IDSYS.JouNotat ON IDSYS.JouHend.JouHendID = IDSYS.JouNotat.JouHend_Id 
                                ) AS ContactType ON ContactType.JouNotatId = IDSYS.JouNotat.JouNotatId " + sqlFilter + @" AND (IDSYS.SYSEVENT.SysEventType = 64) ORDER BY IDSYS.JouKart.RegKontaktID, IDSYS.JouNotat.JouNotatId";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }
                
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }

                    // Both bounds are bare yyyy-MM-dd literals with no end-of-day time, and no
                    // ContactID token is mapped in this branch.
                    sqlFilter = sqlFilter.Replace("DateField", "CODEDATE").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    sqlFilter = sqlFilter.Replace("PatientID", "ID").Replace("CareProviderID", "DOCINIT");

                    // KL is returned as both hour and minute, and the row loop uses a value longer
                    // than two characters whole as the time. ContactID is selected as an empty
                    // string because this query has no contact key.
                    sqlSelect = @"SELECT ID AS PatientID, CODEDATE AS xDate,   
                            KL as xHour, 
                            KL as xMinute, 
                            CODETYPE || KONTAKODE || '_' || KONTATEXT AS ContactType, 
                            USERINIT AS CareProviderID, DOCINIT AS Signature, '' as ContactID 
                            FROM KKODELST JOIN KKODEREG ON KKODEREG.CODENO=KKODELST.CODENO " + sqlFilter + " ORDER BY ID, CODEDATE";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }
                    // User IDs and initials are loaded first so the row loop can turn writer and
                    // owner IDs into initials through OperatorIDtoInit.
                    sqlSelect = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    tblOperatorIDs = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);

                    sqlFilter = sqlFilter.Replace("DateField", "C.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    sqlFilter = sqlFilter.Replace("PatientID", "Pat_ID").Replace("CareProviderID", "C.Owner_ID");
                    sqlFilter = sqlFilter.Replace("ContactID", "C.Contact_ID");

                    // This is a comma join: the CT.ContType_ID condition is appended after the
                    // filter with AND, which relies on sqlFilter always starting with WHERE.
                    sqlSelect = @"select C.Contact_ID as ContactID, C.Pat_ID as PatientID, C.WRITER_ID as CareProviderID, C.Owner_ID as Signature, 
                                C.Cont_TS as xDate, 
                                to_char(C.CONT_TS, 'HH24') AS xHour, 
                                to_char(C.CONT_TS, 'MI') AS xMinute, 
                                CT.ContType_Name as ContactType FROM CONTACT C, ContactType CT " + sqlFilter + " AND CT.ContType_ID = C.ContType_ID";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }
                    
                    // Date literals use brace syntax in month/day/year order with the invariant
                    // culture, so the text does not follow the machine's culture; ToDate carries
                    // no time part.
                    sqlFilter = sqlFilter.Replace("DateField", "DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    sqlFilter = sqlFilter.Replace("PatientID", "PASIENTID").Replace("CareProviderID", "SIGNATUR");
                    // KLOKKE is read as text, with characters 1-2 as the hour and 4-5 as the
                    // minute, so '14:05' gives '14' and '05'. TYPE holds a numeric code that the
                    // row loop translates to text.
                    sqlSelect = @"SELECT PASIENTID AS PatientID, DATO AS xDate, KLOKKE, 
                            SUBSTR(KLOKKE, 1, 2) AS xHour, 
                            SUBSTR(KLOKKE, 4, 2) AS xMinute, 
                            SIGNATUR AS CareProviderID, SIGNATUR AS Signature, TYPE as ContactType, '' as ContactID 
                    FROM Tbl00008 " + sqlFilter + " ORDER BY PASIENTID, DATO";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }

                    // [Date] is bracketed so it is read as a column name; the end bound gets
                    // 23:59:59 to include the whole last day.
                    sqlFilter = sqlFilter.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    sqlFilter = sqlFilter.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                    sqlFilter = sqlFilter.Replace("ContactID", "contactID");

                    sqlSelect = @"SELECT patientId AS PatientID, [Date] AS xDate,  
                                SUBSTRING(CONVERT(VARCHAR(5),[Date],114), 1, 2) AS xHour, 
                                SUBSTRING(CONVERT(VARCHAR(5),[Date],114), 4, 2) AS xMinute, 
                            userSign AS CareProviderID, signature AS Signature, TYPE as ContactType, contactID as ContactID 
                    FROM Contacts " + sqlFilter + " ORDER BY patientId, [Date]";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) { connOleDb.Open(); }
                    sqlFilter = sqlFilter.Replace("DateField", "Dato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The care-provider token maps to the actor ID reached through the employee
                    // licence join, and every row gets the same literal contact type.
                    sqlFilter = sqlFilter.Replace("PatientID", "PID").Replace("CareProviderID", "a.ActorID");

                    sqlSelect = @"SELECT PID as PatientID, Dato as xDate, 
                             SUBSTRING(CONVERT(VARCHAR(5),[Dato],114), 1, 2) AS xHour, 
                             SUBSTRING(CONVERT(VARCHAR(5),[Dato],114), 4, 2) AS xMinute, 
                             a.ActorID as CareProviderID, 
                             a.ActorID as Signature, 
                             'kons' as ContactType,
                             '' as ContactID  
                             FROM dbo.Journal j INNER JOIN dbo.EmployeeActor a ON j.BID = a.EmployeeLicenseID " + sqlFilter + " ORDER BY PID, Dato";

                    tblData = OleDBRelated.GetOleDbData(sqlSelect, connOleDb);
                }

                // Each source row becomes one Contact row; a DBNull patient ID leaves that cell
                // DBNull, and the readers below skip such rows.
                foreach (DataRow dr in tblData.Rows)
                {
                    DataRow newRow = tblContact.NewRow();
                    if (!(dr["PatientID"] == System.DBNull.Value)) { newRow["PatientID"] = dr["PatientID"].ToString().Trim(); }

                    // xDate must come back as a DateTime; a DBNull or text value makes this cast
                    // throw. The exception then leaves the method through the rethrow below, with
                    // the Contact table already added but only partly filled.
                    DateTime xDate = (DateTime)dr["xDate"];
                    // xHour '09' with xMinute '30' gives 'yyyyMMdd 09:30:00'. A value already
                    // holding both parts, such as KL '09:30' (length 5), is used whole and gives
                    // the same 'yyyyMMdd 09:30:00'.
                    if (dr["xHour"].ToString().Trim().Length > 2)
                    { newRow["Date"] = xDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":00";  }
                    else { newRow["Date"] = xDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":" + dr["xMinute"].ToString().Trim() + ":00"; }

                    // Only the branch that filled tblOperatorIDs gives the translation a table of
                    // IDs and initials; every other system passes it an empty table.
                    newRow["CareProviderID"] = StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), tblOperatorIDs);

                    newRow["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), tblOperatorIDs);
                    string contactType = "";
                    if (!(dr["ContactType"] == System.DBNull.Value)) { contactType = dr["ContactType"].ToString().Trim(); }
                    // Only this system's contact types are translated from numeric codes; unlisted
                    // codes, and values from every other system, pass through unchanged.
                    if (EPRsystem == EPRtypes.Winmed2)
                    {
                        switch (contactType)
                        {
                            case "2": contactType = "Telefon";
                                break;
                            case "3": contactType = "Enkel pasientkontakt";
                                break;
                            case "4": contactType = "Konsultasjon";
                                break;
                            case "5": contactType = "Konsultasjon ø.hjelp";
                                break;
                            case "6": contactType = "Konsultasjon kontroll";
                                break;
                            case "7": contactType = "Sykebesøk";
                                break;
                            case "8": contactType = "Sykebesøk ø.hjelp";
                                break;
                            case "10": contactType = "Tlf komm. helse mm.";
                                break;
                            case "11": contactType = "Enkel paskont. m/res";
                                break;
                        }
                    }
                    newRow["ContactType"] = contactType;
                    // DBNull.ToString() gives an empty string, so a selected '' and a NULL both
                    // end up as an empty ContactID.
                    newRow["ContactID"] = dr["ContactID"].ToString().Trim();
                    tblContact.Rows.Add(newRow);
                }
                // Returns the same DataSet instance the caller passed in, now holding the Contact
                // table.
                return EPRtables;

            }
            catch (Exception)
            {
                throw;
            }
        }
        
        // The record systems whose contact query applies a ContactID criterion given as Argument.
        private static bool FiltersOnContactID(EPRtypes EPRsystem)
        {
            return EPRsystem == EPRtypes.WinMed3 || EPRsystem == EPRtypes.Infodoc || EPRsystem == EPRtypes.Vision;
        }

        /// <summary>
        /// Given a contact ID, return the PatientID, signature and CareProviderID
        /// </summary>
        public static string GetSingleContactInformation(EPRtypes EPRsystem, string ContactID, OleDbConnection connOleDb)
        {
            DataSet tables = new DataSet();
            DateTime startDate = new DateTime(1900, 1, 1);
            DateTime endDate = DateTime.Today;
            DataSet EPRtables = new DataSet();

            // Systems whose branch ignores a ContactID criterion get an empty string at once;
            // querying them would return every contact in the range instead of the one asked for.
            if (!FiltersOnContactID(EPRsystem)) return "";
            // Single quotes in the ID are doubled and a null ID becomes empty, so the value stays
            // inside the quoted literal. The range runs from a fixed early start through today, so
            // contacts dated after today are not found.
            DataSet contactData = GetContactData(EPRsystem, "", "", startDate, endDate, "ContactID='" + (ContactID ?? "").Replace("'", "''") + "'", connOleDb, null, EPRtables);
            string retVal = "";

            // Tables[0] is the Contact table, because GetContactData adds it to a fresh DataSet.
            // The first row with a patient ID decides the result, as
            // PatientID#Signature#CareProviderID, e.g. '42#AB#CD'; if no row has one, the result
            // is empty.
            foreach (DataRow dr in contactData.Tables[0].Rows)
            {
                if (dr["PatientID"] != System.DBNull.Value)
                {
                    retVal = dr["PatientID"].ToString().Trim() + "#";

                    if (dr["Signature"] != System.DBNull.Value)
                    {
                        retVal += dr["Signature"].ToString().Trim();
                    }
                    retVal += "#";

                    if (dr["CareProviderID"] != System.DBNull.Value)
                    {
                        retVal += dr["CareProviderID"].ToString().Trim();
                    }
                    return retVal;
                }
            }
            return "";
        }

        /// <summary>
        /// Maps keys of the form PatientID#yyyyMMdd#Signature to the contact type, e.g.
        /// '42#&lt;day&gt;#AB' to 'Konsultasjon'. A null PatientID or CareProviderID becomes an
        /// empty string, so no criterion is added for it.
        /// </summary>
        public static Dictionary<string, string> LoadPatientContactsToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            Dictionary<string, string> retDict = new Dictionary<string, string>();
            DataSet EPRtables = new DataSet();
            EPRtables = GetContactData(EPRsystem, PatientID ?? "", CareProviderID ?? "", FromDate, ToDate, Argument, connOleDb, connOdbc, EPRtables);
            string pat = "";
            foreach (DataRow dr in EPRtables.Tables[0].Rows)
            {
                if (dr["PatientID"] != System.DBNull.Value)
                {
                    pat = dr["PatientID"].ToString().Trim() + "#";

                    if (dr["Date"] != System.DBNull.Value)
                    {
                        // Date always starts with yyyyMMdd, so the first eight characters are the
                        // day; dropping the time gives all contacts on one day the same key.
                        pat += dr["Date"].ToString().Substring(0, 8);
                        string sig = "";
                        // Signature goes into the key as stored, without trimming, while the
                        // contact type value below is trimmed.
                        if (dr["Signature"] != System.DBNull.Value) { sig = dr["Signature"].ToString(); }
                        pat += "#" + sig;
                        string ctp = "";
                        if (dr["ContactType"] != System.DBNull.Value) { ctp = dr["ContactType"].ToString().Trim(); }
                        // When a patient has several contacts with the same signature on the same
                        // day, only the first row's contact type is kept, in the order the query
                        // returned them.
                        if (!retDict.ContainsKey(pat)) { retDict.Add(pat, ctp); }
                    }
                }
            }
            return retDict;
        }
    }
}

/*
 * Builds a table named "Analysis" of lab results for one record system, a date range and optional
 * filter fragments, and adds it to the caller's DataSet. A WHERE template uses placeholder words
 * (DateField, FromDate, ToDate, PatientID, CareProviderID, AnalysisCode, AnalysisName). Each
 * system's branch rewrites those words into its own column names and date literal syntax. The
 * branch then appends the result to a SELECT that gives each column a shared alias, and the query
 * runs through OleDBRelated.GetOleDbData on the OLE DB connection. Each returned row is copied
 * into the new table as trimmed text, with the date reformatted and user ids passed through
 * StringManipulation.OperatorIDtoInit.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Globalization;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// The patients' lab analyses (table "Analysis"), read from the lab tables of each record system.
    /// </summary>
    public static class Analysis
    {
        /// <summary>
        /// PatientID, CareProviderID and Argument are SQL condition text written with the
        /// placeholder words, not bare values: for Infodoc, "PatientID='123'" becomes
        /// "IDSYS.JOUKART.RegKontaktID='123'". The table is added to EPRtables, so a second call on
        /// the same DataSet throws DuplicateNameException from DataTableCollection.Add.
        /// </summary>
        public static DataSet GetAnalysisData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate,
            string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // The placeholders are swapped with String.Replace, which is case-sensitive and
            // replaces every occurrence, including any inside quoted values of the caller's
            // fragments.
            string WhereStr = "WHERE (DateField>=FromDate AND DateField<=ToDate)";

            // An empty string adds no condition.
            if (PatientID != "")
                WhereStr += " AND (" + PatientID + ")";
            if (CareProviderID != "")
                WhereStr += " AND (" + CareProviderID + ")";
            if (Argument != "")
                WhereStr += " AND (" + Argument + ")";

            // The table is created before any query, so it exists with no rows when the system has
            // no branch or nothing matches.
            DataTable dtAnalysis = EPRtables.Tables.Add("Analysis");
            // Every column is a string; the date is stored as "yyyyMMdd HH:mm:ss" text, not as a
            // DateTime.
            dtAnalysis.Columns.AddRange(new DataColumn[] { new DataColumn("Date", typeof(String)), new DataColumn("PatientID", typeof(String)),
                new DataColumn("CareProviderID", typeof(String)), new DataColumn("Signature", typeof(String)),
                new DataColumn("AnalysisCode", typeof(String)), new DataColumn("AnalysisName", typeof(String)),
                new DataColumn("Result", typeof(String)), new DataColumn("ContactID", typeof(String)) });

            // queryString staying "" is what skips the query for a system without a branch.
            string queryString = "";
            DataTable dtResult = new DataTable();
            // Filled only in the Vision branch; every other system hands an empty user table to
            // OperatorIDtoInit.
            DataTable dtSysUser = new DataTable();

            if (EPRsystem == EPRtypes.Infodoc)
            {
                WhereStr = WhereStr.Replace("PatientID", "IDSYS.JOUKART.RegKontaktID").Replace("CareProviderID", "IDSYS.SYSUSER.Signature");
                // The upper bound gets " 23:59:59" so a timestamp later on the last day still
                // passes "<= ToDate".
                WhereStr = WhereStr.Replace("DateField", "IDSYS.JOUHEND.HendDatetm").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                    .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                WhereStr = WhereStr.Replace("AnalysisCode", "IDSYS.JOULABSAMPLE.SampleName").Replace("AnalysisName", "IDSYS.JOULABSAMPLE.DisplayName");

                queryString = @"SELECT IDSYS.JOUNOTAT.JouNotatId AS ContactID, IDSYS.JOUKART.RegKontaktID AS PatientID, IDSYS.SYSUSER.Signature AS Signature,
                        IDSYS.SYSUSER.Signature AS CareProviderID, IDSYS.JOUHEND.HendDatetm AS xDate, IDSYS.JOULABSAMPLE.SampleName AS AnalysisCode,
                        IDSYS.JOULABSAMPLE.DisplayName AS AnalysisName, IDSYS.JOULABSAMPLE.Result AS Result
                        FROM IDSYS.JOULABSAMPLE INNER JOIN
                        IDSYS.JOUNOTAT ON IDSYS.JOULABSAMPLE.JouNotat_Id = IDSYS.JOUNOTAT.JouNotatId INNER JOIN
                        IDSYS.JOUHEND ON IDSYS.JOUNOTAT.JouHend_Id = IDSYS.JOUHEND.JouHendID INNER JOIN
                        IDSYS.JOUKART ON IDSYS.JOUHEND.Jou_Id = IDSYS.JOUKART.JourID INNER JOIN
                        IDSYS.SYSEVENTLINK ON IDSYS.JOUNOTAT.Local_Id = IDSYS.SYSEVENTLINK.EventLocal_Id INNER JOIN
                        IDSYS.SYSEVENT ON IDSYS.SYSEVENTLINK.SysEvent_Id = IDSYS.SYSEVENT.SysEventID INNER JOIN
                        IDSYS.SYSSESSION ON IDSYS.SYSEVENT.SysSession_Id = IDSYS.SYSSESSION.SysSessionID INNER JOIN
                        IDSYS.SYSUSER ON IDSYS.SYSSESSION.User_Id = IDSYS.SYSUSER.SysUserID " +
                        WhereStr + " AND IDSYS.SYSEVENT.SysEventType = 64" +
                        " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.JOUHEND.HendDatetm";
            }
            else if (EPRsystem == EPRtypes.SystemX)
            {
                // Both bounds are bare dates here, with no end-of-day time added as in the
                // Infodoc, Vision and WinMed3 branches.
                WhereStr = WhereStr.Replace("DateField", "DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'")
                    .Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                WhereStr = WhereStr.Replace("PatientID", "ID").Replace("AnalysisCode", "ANANR").Replace("AnalysisName", "ANALYSIS");

                queryString = @"SELECT ID AS PatientID, DATO AS xDate, ANANR AS AnalysisCode, ANALYSIS AS AnalysisName, ANARESULT AS Result,
                    '' AS CareProviderID, '' AS Signature, '' AS ContactID FROM LABANA " + WhereStr + " ORDER BY ID, DATO, ANANR";
            }
            else if (EPRsystem == EPRtypes.Vision)
            {
                // The user list is read first, on the same connection, so it can later be passed
                // to OperatorIDtoInit for both user columns.
                queryString = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                dtSysUser = OleDBRelated.GetOleDbData(queryString, connOleDb);

                WhereStr = WhereStr.Replace("DateField", "A.SPECIMEN_TAKEN_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'")
                    .Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                // A CareProviderID fragment is matched against C.OWNER_ID, the column the SELECT
                // returns as Signature; the CareProviderID column itself comes from C.WRITER_ID.
                WhereStr = WhereStr.Replace("PatientID", "C.PAT_ID").Replace("CareProviderID", "C.OWNER_ID");
                WhereStr = WhereStr.Replace("AnalysisCode", "A.ANALYSIS_ID").Replace("AnalysisName", "N.NAME_SHORT");

                // A result belongs to a contact through its lab order
                queryString = @"SELECT C.CONTACT_ID AS ContactID, C.PAT_ID AS PatientID, C.OWNER_ID AS Signature, C.WRITER_ID AS CareProviderID,
                    A.SPECIMEN_TAKEN_TS AS xDate, A.ANALYSIS_ID AS AnalysisCode, N.NAME_SHORT AS AnalysisName, F_AA_LONG_TO_VARCHAR2(A.RESULT_ID) AS Result
                    FROM ANALYSIS_RESULT A, LAB_ORDER L, CONTACT C,
                    (SELECT ANALYSIS_ID, MAX(NAME_SHORT) AS NAME_SHORT FROM ANALYSIS GROUP BY ANALYSIS_ID) N " + WhereStr +
                    " AND (A.ORDER_ID = L.ORDER_ID) AND (C.CONTACT_ID = L.CONTACT_ID) AND (N.ANALYSIS_ID = A.ANALYSIS_ID) ORDER BY C.PAT_ID, A.SPECIMEN_TAKEN_TS";
            }
            else if (EPRsystem == EPRtypes.Winmed2)
            {
                // Dates go inside curly braces in month/day/year order; InvariantCulture keeps the
                // '/' literal, since in a custom format '/' otherwise becomes the current
                // culture's date separator.
                WhereStr = WhereStr.Replace("DateField", "a.DATOSVAR").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}")
                    .Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) + "}");
                WhereStr = WhereStr.Replace("PatientID", "a.PASIENTID").Replace("AnalysisCode", "a.PRØVEID").Replace("AnalysisName", "n.NAVN");

                // Grouping the name table by ID with MAX(NAVN) gives one name per code, so the
                // join cannot repeat a result. With the LEFT JOIN, a code that has no name keeps
                // its row with AnalysisName DBNull.
                queryString = @"SELECT a.PASIENTID AS PatientID, a.DATOSVAR AS xDate, a.PRØVEID AS AnalysisCode, n.NAVN AS AnalysisName, a.SVAR AS Result,
                    '' AS CareProviderID, '' AS Signature, '' AS ContactID
                    FROM TBL00023 a LEFT JOIN (SELECT ID, MAX(NAVN) AS NAVN FROM Tbl00020 GROUP BY ID) n ON a.PRØVEID = n.ID " +
                    WhereStr + " ORDER BY a.PASIENTID, a.DATOSVAR";
            }
            else if (EPRsystem == EPRtypes.WinMed3)
            {
                WhereStr = WhereStr.Replace("DateField", "[Date]").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'")
                    .Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                WhereStr = WhereStr.Replace("PatientID", "patientId").Replace("CareProviderID", "signature");
                WhereStr = WhereStr.Replace("AnalysisCode", "analysisId").Replace("AnalysisName", "analysisName");

                // The single signature column fills both CareProviderID and Signature.
                queryString = @"SELECT patientId AS PatientID, [date] AS xDate, analysisId AS AnalysisCode, analysisName AS AnalysisName, result AS Result,
                    signature AS CareProviderID, signature AS Signature, '' AS ContactID
                    FROM Analyses " + WhereStr + " ORDER BY patientId, [date], analysisId";
            }

            // Opus: the suite reads no lab table from it, so its table stays empty.
            if (queryString != "")
                dtResult = OleDBRelated.GetOleDbData(queryString, connOleDb);

            // The copy reads the aliases by name, so every branch's SELECT must supply all eight
            // (with xDate, not Date), or the DataRow indexer throws ArgumentException.
            foreach (DataRow sourceRow in dtResult.Rows)
            {
                DataRow rwAnalysis = dtAnalysis.NewRow();

                // A DBNull source field is skipped, leaving that column of the new row DBNull
                // rather than "".
                if (sourceRow["PatientID"] != DBNull.Value)
                    rwAnalysis["PatientID"] = sourceRow["PatientID"].ToString().Trim();
                if (sourceRow["xDate"] != DBNull.Value)
                    rwAnalysis["Date"] = Convert.ToDateTime(sourceRow["xDate"]).ToString("yyyyMMdd HH:mm:ss");
                if (sourceRow["AnalysisCode"] != DBNull.Value)
                    rwAnalysis["AnalysisCode"] = sourceRow["AnalysisCode"].ToString().Trim();
                if (sourceRow["AnalysisName"] != DBNull.Value)
                    rwAnalysis["AnalysisName"] = sourceRow["AnalysisName"].ToString().Trim();
                if (sourceRow["Result"] != DBNull.Value)
                    rwAnalysis["Result"] = sourceRow["Result"].ToString().Trim();
                if (sourceRow["CareProviderID"] != DBNull.Value)
                    rwAnalysis["CareProviderID"] = StringManipulation.OperatorIDtoInit(sourceRow["CareProviderID"].ToString().Trim(), dtSysUser);
                if (sourceRow["Signature"] != DBNull.Value)
                    rwAnalysis["Signature"] = StringManipulation.OperatorIDtoInit(sourceRow["Signature"].ToString().Trim(), dtSysUser);
                if (sourceRow["ContactID"] != DBNull.Value)
                    rwAnalysis["ContactID"] = sourceRow["ContactID"].ToString().Trim();
                dtAnalysis.Rows.Add(rwAnalysis);
            }

            // The same DataSet that was passed in is returned, now holding the Analysis table.
            return EPRtables;
        }
    }
}

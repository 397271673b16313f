/*
 * Builds a "PatientHistory" table of social, previous-disease, allergy and stimulant notes for the
 * patients matched by a filter expression, and adds it to the caller's DataSet. Infodoc rows are
 * fetched per text type and merged into one row per patient, in an intermediate table with the
 * same schema. Winmed2 rows come straight from one query. A final pass trims every value and
 * stamps the extraction time. If no rows were found, a single blank row carrying the requested
 * patient ID is added instead.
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
    public static class PatientHistory
    {

        public static DataSet GetPatientHistoryData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate,
                                                        OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // The clause is always built, so PatientID is expected to hold a filter such as
                // "PatientID=42".
                string strWhere = "WHERE (" + PatientID + ")";
                DataTable tablePatientHistory = new DataTable();
                // Adding the table throws if EPRtables already holds a table named PatientHistory.
                tablePatientHistory = EPRtables.Tables.Add("PatientHistory");
                tablePatientHistory.Columns.AddRange(new DataColumn[] { new DataColumn("PatientID", typeof(string)),
                                                        new DataColumn("FamSocial", typeof(string)), new DataColumn("PrevDisease", typeof(string)), new DataColumn("Allergy", typeof(string)),
                                                        new DataColumn("Stimulants", typeof(string)), new DataColumn("ExtractionDate", typeof(string)) });

                string strSQL = "";
                DataTable tableExtract = new DataTable();

                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    strWhere = strWhere.Replace("PatientID", "IDSYS.JouDraftText.Jou_ID");

                    // For each patient the query takes the row with the highest Local_ID of
                    // DraftType 1 and, separately, of DraftType 4. A patient therefore yields up
                    // to two rows, ordered by patient ID so that they sit together.
                    strSQL = "SELECT IDSYS.JouDraftText.Jou_ID AS PatientID, IDSYS.JouDraftText.DraftText as Text, IDSYS.JouDraftText.DraftType as Type FROM IDSYS.JouDraftText\r\n" +
                             "                                    WHERE IDSYS.JouDraftText.Local_ID IN (SELECT MAX(IDSYS.JouDraftText.Local_ID) FROM IDSYS.JouDraftText " + strWhere + " AND IDSYS.JouDraftText.DraftType=1 " +
                             " GROUP BY IDSYS.JouDraftText.Jou_ID)\r\n" +
                             "                                    UNION ALL\r\n" +
                             "                                    SELECT IDSYS.JouDraftText.Jou_ID AS PatientID, IDSYS.JouDraftText.DraftText as Text, IDSYS.JouDraftText.DraftType as Type FROM IDSYS.JouDraftText\r\n" +
                             "                                    WHERE IDSYS.JouDraftText.Local_ID IN (SELECT MAX(IDSYS.JouDraftText.Local_ID) FROM IDSYS.JouDraftText " + strWhere + " AND IDSYS.JouDraftText.DraftType=4 " +
                             " GROUP BY IDSYS.JouDraftText.Jou_ID)\r\n" +
                             "                                    ORDER BY IDSYS.JouDraftText.Jou_ID";

                    System.Data.DataTable tableInfodocExtrat = Utilities.OleDBRelated.GetOleDbData(strSQL, connOleDb);
                    
                    if (tableInfodocExtrat.Rows.Count > 0)
                    {
                        string strPatientID = "";
                        int iRow = 0;
                        // Clone copies only the columns, so the merged rows land in a table the
                        // shared copy loop below can read like any other extract.
                        tableExtract = tablePatientHistory.Clone();
                        DataRow resultRow = tableExtract.NewRow();

                        foreach (DataRow row in tableInfodocExtrat.Rows)
                        {
                            if (!row["PatientID"].Equals(DBNull.Value))
                            {
                                // A row is flushed when the ID changes. Tracing rows (42, type 1),
                                // (42, type 4), (43, type 1): 42 gets FamSocial and then
                                // PrevDisease, the switch to 43 adds 42's row, and 43's row is
                                // added on the last iteration.
                                if (iRow > 0) if (row["PatientID"].ToString().Trim() != strPatientID)
                                    {
                                        tableExtract.Rows.Add(resultRow);
                                        resultRow = tableExtract.NewRow();
                                    }

                                resultRow["PatientID"] = row["PatientID"].ToString().Trim();
                                if (row["Type"].ToString() == "1") resultRow["FamSocial"] = row["Text"].ToString().Trim();
                                if (row["Type"].ToString() == "4") resultRow["PrevDisease"] = row["Text"].ToString().Trim();
                                // Allergy and stimulants are not read from this system; a fixed
                                // text is stored instead.
                                resultRow["Allergy"] = "Ikke tilgjengelig i EPJ";
                                resultRow["Stimulants"] = "Ikke tilgjengelig i EPJ";
                                resultRow["ExtractionDate"] = DateTime.Now.ToString("yyyyMMdd HH:mm:ss");

                                // The last row has to be added here, because no later ID change
                                // will flush it.
                                if (iRow == tableInfodocExtrat.Rows.Count - 1)
                                    tableExtract.Rows.Add(resultRow);

                                strPatientID = row["PatientID"].ToString().Trim();
                            }

                            // iRow counts every source row, including those with a null ID, so it
                            // lines up with the Rows.Count check above.
                            iRow++;
                        }
                    }
                }

                else if (EPRsystem == EPRtypes.SystemX)
                {
                    // SystemX and Vision only open the connection and run no query, so they always
                    // end in the blank-row case, as do WinMed3 and any other system.
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                }
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
                    strWhere = strWhere.Replace("PatientID", "PASIENTID");
                    // Columns are aliased to the result names the copy loop reads; ExtractionDate
                    // is not selected because that loop sets it.
                    strSQL = "SELECT PASIENTID as PatientID, FAMSOS as FamSocial, TIDLSYKD as PrevDisease, ALLERGI AS Allergy, STIMULI as Stimulants\r\n" +
                                        "                            FROM Tbl00005 " + strWhere + " ORDER BY PASIENTID";

                    tableExtract = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                }

                if (tableExtract.Rows.Count > 0)
                {
                    foreach (DataRow rowEpr in tableExtract.Rows)
                    {
                        DataRow row = tablePatientHistory.NewRow();
                        if (!rowEpr["PatientID"].Equals(DBNull.Value)) row["PatientID"] = rowEpr["PatientID"].ToString().Trim();
                        // Null source values become empty strings through ToString, and
                        // ExtractionDate is restamped with the current local time, replacing any
                        // value set in the merge.
                        row["FamSocial"] = rowEpr["FamSocial"].ToString().Trim();
                        row["PrevDisease"] = rowEpr["PrevDisease"].ToString().Trim();
                        row["Allergy"] = rowEpr["Allergy"].ToString().Trim();
                        row["Stimulants"] = rowEpr["Stimulants"].ToString().Trim();
                        row["ExtractionDate"] = DateTime.Now.ToString("yyyyMMdd HH:mm:ss");

                        tablePatientHistory.Rows.Add(row);
                    }
                }
                else
                {
                    DataRow rowNoData = tablePatientHistory.NewRow();
                    // With nothing found, one placeholder row is still added. Its ID is the filter
                    // text with "PatientID=" removed, e.g. "PatientID=42" → "42", and every note
                    // is empty.
                    rowNoData["PatientID"] = PatientID.Replace("PatientID=", "");
                    rowNoData["FamSocial"] = "";
                    rowNoData["PrevDisease"] = "";
                    rowNoData["Allergy"] = "";
                    rowNoData["Stimulants"] = "";
                    rowNoData["ExtractionDate"] = DateTime.Now.ToString("yyyyMMdd HH:mm:ss");

                    tablePatientHistory.Rows.Add(rowNoData);
                }

                // Returns the DataSet that was passed in, now holding the PatientHistory table.
                return EPRtables;
            }
            catch (Exception)
            {
                throw;
            }
        }

    }
}

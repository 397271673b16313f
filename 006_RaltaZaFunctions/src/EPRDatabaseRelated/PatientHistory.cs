/*
 * Builds a "PatientHistory" table inside a DataSet supplied by the caller, with one row per
 * patient holding family and social history, previous diseases, allergy, stimulants and an
 * extraction timestamp, read from whichever record system EPRsystem selects. The PatientID
 * argument is a filter expression. Its "PatientID" token is rewritten to each system's column name
 * before it is placed in a WHERE clause. Each source branch leaves its rows in EPRdataTable under
 * the target column names, and a shared copy loop then moves them into the new table. When a
 * branch yields no rows, a single row with only the patient ID and timestamp is added instead.
 */
using System;
using System.Collections.Generic;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Data;

using RaltaZa.Functions.Utilities;
using RaltaZa.Enumerations;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Summary description for PatientHistory
    /// </summary>
    public static class PatientHistory
    {

        #region Extracting PHI data

        /// <summary>
        /// Returns the same DataSet it was given, now holding the new table. The table name is
        /// fixed, so a second call on the same DataSet fails when Add meets the existing
        /// "PatientHistory" table.
        /// </summary>
        public static DataSet GetPatientHistoryData(EPRtypes EPRsystem
                                                    , string PatientID
                                                    , string CareProviderID
                                                    , DateTime FromDate
                                                    , DateTime ToDate
                                                    , OleDbConnection connOleDb
                                                    , OdbcConnection connOdbc
                                                    , DataSet EPRtables)
        {

            try
            {
                // PatientID is expected to read like "PatientID=42", or any condition using that
                // token, and is inserted verbatim. For the Infodoc branch, the Replace below turns
                // it into "WHERE (IDSYS.JouDraftText.Jou_ID=42)".
                string sqlNarrow = "WHERE (" + PatientID + ")";

                #region patient alert structure
                // Creates Patient history data table in the dataset.
                DataTable tblPHIdata = new DataTable();
                // Add(string) creates the table and registers it in EPRtables, so the rows added
                // later reach the caller through the returned DataSet.
                tblPHIdata = EPRtables.Tables.Add("PatientHistory");
                DataColumnCollection colsData = tblPHIdata.Columns;

                colsData.AddRange(new DataColumn[]{
                    new DataColumn("PatientID", typeof(string)),
                    new DataColumn("FamSocial", typeof(string)),
                    new DataColumn("PrevDisease", typeof(string)),
                    new DataColumn("Allergy", typeof(string)),
                    new DataColumn("Stimulants", typeof(string)),
                    new DataColumn("ExtractionDate", typeof(string)) });
                #endregion

                #region Reads from EPR
                String szSQL = "";
                DataTable EPRdataTable = new DataTable();

                #region Infodoc
                // Only the Infodoc and Winmed2 branches query data. SystemX and Vision only open
                // the connection, and WinMed3 does nothing, so these leave EPRdataTable empty and
                // end in the single-row fallback.
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    // Each subquery keeps, per patient, only the row with the highest Local_ID for
                    // DraftType 1 and for DraftType 4. The union therefore holds at most two rows
                    // per patient, sorted by Jou_ID so that each patient's rows are adjacent.
                    sqlNarrow = sqlNarrow.Replace("PatientID", "IDSYS.JouDraftText.Jou_ID");

                    // DraftType: 1 = social history, 4 = previous diseases

                    szSQL = @"SELECT IDSYS.JouDraftText.Jou_ID AS PatientID, IDSYS.JouDraftText.DraftText as Text, IDSYS.JouDraftText.DraftType as Type FROM IDSYS.JouDraftText
                                    WHERE IDSYS.JouDraftText.Local_ID IN (SELECT MAX(IDSYS.JouDraftText.Local_ID) FROM IDSYS.JouDraftText " + sqlNarrow + @" AND IDSYS.JouDraftText.DraftType=1  GROUP BY IDSYS.JouDraftText.Jou_ID)
                                    UNION ALL
                                    SELECT IDSYS.JouDraftText.Jou_ID AS PatientID, IDSYS.JouDraftText.DraftText as Text, IDSYS.JouDraftText.DraftType as Type FROM IDSYS.JouDraftText
                                    WHERE IDSYS.JouDraftText.Local_ID IN (SELECT MAX(IDSYS.JouDraftText.Local_ID) FROM IDSYS.JouDraftText " + sqlNarrow + @" AND IDSYS.JouDraftText.DraftType=4  GROUP BY IDSYS.JouDraftText.Jou_ID)
                                    ORDER BY IDSYS.JouDraftText.Jou_ID";

                    EPRdataTable = OleDBRelated.GetOleDbData(szSQL, connOleDb);

                    if (EPRdataTable.Rows.Count > 0)
                    {
                        // Since the EPRdataTable-dataset is structured as a table with one row per patient per DraftType.
                        // Thus this dataset must be re-structured so that there is one row per patients.
                        string previousPatientID = ""; int rowIndex = 0;

                        // The clone copies the target columns without any rows, so after the pivot
                        // EPRdataTable has exactly the column names that the shared copy loop
                        // reads.
                        DataTable tblReturn = tblPHIdata.Clone();
                        DataRow rowReturn = tblReturn.NewRow();

                        foreach (DataRow rowData in EPRdataTable.Rows)
                        {
                            if (rowData["PatientID"] != System.DBNull.Value)
                            {
                                // A row is finished when the patient ID changes. For example, rows
                                // (A,1),(A,4),(B,1) give row A with FamSocial and PrevDisease,
                                // then row B with FamSocial only. The first source row never
                                // triggers a flush, because nothing has been accumulated yet.
                                if (rowIndex > 0)
                                    if (rowData["PatientID"].ToString().Trim() != previousPatientID) { tblReturn.Rows.Add(rowReturn); rowReturn = tblReturn.NewRow(); }

                                rowReturn["PatientID"] = rowData["PatientID"].ToString().Trim();
                                if (rowData["Type"].ToString() == "1") rowReturn["FamSocial"] = rowData["Text"].ToString().Trim();
                                if (rowData["Type"].ToString() == "4") rowReturn["PrevDisease"] = rowData["Text"].ToString().Trim();
                                // Allergy and Stimulants have no source column in this system, so
                                // every pivoted row gets a fixed text for them.
                                rowReturn["Allergy"] = "Ikke tilgjengelig i EPJ";
                                rowReturn["Stimulants"] = "Ikke tilgjengelig i EPJ";
                                DateTime tNow = DateTime.Now;
                                rowReturn["ExtractionDate"] = tNow.ToString("yyyyMMdd HH:mm:ss");

                                // The last accumulated row has no following change of patient to
                                // trigger its Add, so it is added when the loop reaches the final
                                // index of EPRdataTable.
                                if (rowIndex == EPRdataTable.Rows.Count - 1) tblReturn.Rows.Add(rowReturn);
                                previousPatientID = rowData["PatientID"].ToString().Trim();
                            }
                            // rowIndex counts every source row, including rows skipped for a null
                            // ID, so it stays aligned with Rows.Count for the last-row check.
                            rowIndex += 1;
                        }
                        EPRdataTable = tblReturn;
                    }

                }
                #endregion Infodoc
                #region SystemX
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                }
                #endregion SystemX
                #region Vision
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                }
                #endregion Vision
                #region Winmed2
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    sqlNarrow = sqlNarrow.Replace("PatientID", "PASIENTID");
                    // The columns are aliased to the target names, and the table already holds one
                    // row per patient, so no pivot is needed before the shared copy.
                    szSQL = @"SELECT PASIENTID as PatientID, FAMSOS as FamSocial, TIDLSYKD as PrevDisease, ALLERGI AS Allergy, STIMULI as Stimulants
                            FROM Tbl00005 " + sqlNarrow + " ORDER BY PASIENTID";
                    EPRdataTable = OleDBRelated.GetOleDbData(szSQL, connOleDb);
                }
                #endregion Winmed2
                #region Winmed3
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                }
                #endregion Winmed3
                #endregion EPR

                #region reads from EPR
                // ToString on a DBNull field yields an empty string, so null source columns become
                // "" after Trim. A null PatientID leaves that column unset in the new row.
                if (EPRdataTable.Rows.Count > 0)
                {
                    foreach (DataRow rowData in EPRdataTable.Rows)
                    {
                        DataRow rowReturn = tblPHIdata.NewRow();

                        if (rowData["PatientID"] != System.DBNull.Value) rowReturn["PatientID"] = rowData["PatientID"].ToString().Trim();
                        rowReturn["FamSocial"] = rowData["FamSocial"].ToString().Trim();
                        rowReturn["PrevDisease"] = rowData["PrevDisease"].ToString().Trim();
                        rowReturn["Allergy"] = rowData["Allergy"].ToString().Trim();
                        rowReturn["Stimulants"] = rowData["Stimulants"].ToString().Trim();
                        DateTime tNow = DateTime.Now;
                        // The timestamp is local time in "yyyyMMdd HH:mm:ss" form, taken
                        // separately for each row.
                        rowReturn["ExtractionDate"] = tNow.ToString("yyyyMMdd HH:mm:ss");

                        tblPHIdata.Rows.Add(rowReturn);
                    }
                }
                else
                {
                    DataRow rowReturn = tblPHIdata.NewRow();
                    // Strips the "PatientID=" prefix so the fallback row carries the bare ID; for
                    // example, "PatientID=42" gives "42". Any other filter text is kept as given.
                    rowReturn["PatientID"] = PatientID.Replace("PatientID=", "");
                    rowReturn["FamSocial"] = "";
                    rowReturn["PrevDisease"] = "";
                    rowReturn["Allergy"] = "";
                    rowReturn["Stimulants"] = "";
                    rowReturn["ExtractionDate"] = DateTime.Now.ToString("yyyyMMdd HH:mm:ss");
                    tblPHIdata.Rows.Add(rowReturn);
                }
                #endregion reads from EPR

                return EPRtables;
            }
            catch (Exception ex)
            {
                // The bare throw rethrows with the original stack trace intact.
                throw;
            }
        }
        #endregion
    }
}

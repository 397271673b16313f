/*
 * Builds a "Recall" table of string columns in the caller's DataSet and fills it with recall rows
 * read from the Opus EPR database. For any other EPR system the table is still added with its
 * columns, but it gets no rows. The caller passes its filters as SQL fragments that use the
 * neutral names PatientID and CareProviderID, and these are renamed to Opus columns before the
 * query runs.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;

using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class Recall
    {
        /// <summary>
        /// PatientID and CareProviderID are SQL condition fragments, not plain ids, and are pasted
        /// into the query as they are; an empty string means no filter. Returns the same DataSet it
        /// was given, now holding the Recall table.
        /// </summary>
        public static DataSet GetRecallData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                string sqlWHERE = "";

                if (PatientID != "")
                    if (PatientID != "") sqlWHERE = " WHERE (" + PatientID + ")";

                // With both filters, for example "PatientID='7'" and "CareProviderID='X'", this
                // builds " WHERE (PatientID='7') AND (CareProviderID='X')".
                if (CareProviderID != "")
                {
                    sqlWHERE += " AND (" + CareProviderID + ")";
                    if (PatientID == "") sqlWHERE = sqlWHERE.Replace("WHERE", "AND");
                }


                DataTable dtData = new DataTable();
                // DataSet.Tables.Add throws if a table named Recall already exists, so a DataSet
                // can be filled only once. If a later step throws, the empty table stays in
                // EPRtables.
                dtData = EPRtables.Tables.Add("Recall");
                dtData.Columns.AddRange(new DataColumn[] {
                  new DataColumn("PatientID", typeof(string))
                , new DataColumn("CareProviderID", typeof(string))
                , new DataColumn("Signature", typeof(string))
                , new DataColumn("RecallInterval", typeof(string))
                , new DataColumn("LastRecall", typeof(string))
                , new DataColumn("NextRecall", typeof(string))                
              });

                string sqlString = "";
                DataTable dtRecall = new DataTable();
                DataTable dtUsers = new DataTable();

                if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Renames the neutral placeholders to Opus column names, so "PatientID='7'"
                    // becomes "Patient_ID='7'".
                    sqlWHERE = sqlWHERE.Replace("PatientID", "Patient_ID").Replace("CareProviderID", "UserID");

                    // The Opus query has no WHERE of its own, so the filter becomes AND terms
                    // appended to the join's ON condition. The connection is opened if it is
                    // closed and is not closed here.
                    sqlString = @"SELECT Patient_ID as PatientID, USERID as CareProviderID, USERID as Signature, RecallInterval, LastRecall, NextRecall FROM Recall 
                    Inner Join [User] On Recall.Employee_ID=[User].Employee_ID " + sqlWHERE.Replace("WHERE", "AND")
                    + @" ORDER BY Patient_ID, NextRecall";

                    dtRecall = OleDBRelated.GetOleDbData(sqlString, connOleDb);
                }

                foreach (DataRow dr in dtRecall.Rows)
                {
                    DataRow nyRad = dtData.NewRow();

                    if (dr["PatientID"] != DBNull.Value) nyRad["PatientID"] = dr["PatientID"].ToString().Trim();

                    // dtUsers is not filled in this method, so OperatorIDtoInit receives an empty
                    // table here; CareProviderID and Signature both come from USERID.
                    nyRad["CareProviderID"] = StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), dtUsers);
                    nyRad["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), dtUsers);
                    // Dates are stored as text in "yyyyMMdd HH:mm:ss" form, and null source values
                    // leave the output cell DBNull.
                    if (dr["LastRecall"] != DBNull.Value)
                    {
                        DateTime myDateTime = (DateTime)dr["LastRecall"];
                        nyRad["LastRecall"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                    }
                    if (dr["NextRecall"] != DBNull.Value)
                    {
                        DateTime myDateTime = (DateTime)dr["NextRecall"];
                        nyRad["NextRecall"] = myDateTime.ToString("yyyyMMdd HH:mm:ss");
                    }
                    if (dr["RecallInterval"] != DBNull.Value) nyRad["RecallInterval"] = dr["RecallInterval"].ToString().Trim();

                    dtData.Rows.Add(nyRad);
                }

                return EPRtables;
            }
            catch (Exception Ex)
            {
                throw;
            }
        }
    }
}

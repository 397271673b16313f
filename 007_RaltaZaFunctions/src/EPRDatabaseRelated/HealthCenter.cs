/*
 * Adds a HealthCenter table with Name, Address, PostalNO and PostalName string columns to the
 * caller's DataSet and fills it from the practice record of the selected record system. The SQL
 * text is chosen by EPRsystem and run on the OLE DB connection through OleDBRelated.GetOleDbData.
 * Each result row is copied with its values trimmed, and the same DataSet is returned with the new
 * table attached.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Data.SqlClient;

using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;
using RaltaZa.Functions.EPRDatabaseRelated;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    public static class HealthCenter
    {
        /// <summary>
        /// Tables.Add throws if the DataSet already holds a table named HealthCenter, so this can
        /// run once per DataSet. For a system type with no branch here, sourceTable stays empty and
        /// the table is added with no rows. The OLE DB connection is opened when closed and left
        /// open.
        /// </summary>
        public static DataSet GetHealthCenterInfo(EPRtypes EPRsystem, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                System.Data.DataTable returnTable = new System.Data.DataTable();
                returnTable = EPRtables.Tables.Add("HealthCenter");

                returnTable.Columns.AddRange(new DataColumn[4] 
                {
                    new DataColumn("Name", typeof(String)), 
                    new DataColumn("Address", typeof(String)),
                    new DataColumn("PostalNO", typeof(String)),
                    new DataColumn("PostalName", typeof(String)),
                });

                string strSQL = "";
                System.Data.DataTable sourceTable = new System.Data.DataTable();
                System.Data.DataTable resultTable = new System.Data.DataTable();
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
					// Only a display name is read, from the DisplayName installation setting; the
					// three address fields come back as empty strings.
					strSQL = @"select InstallationValue as Name, '' as Address, '' as PostalNO, ''as PostalName from IDSYS.SysInstallationSettings SIS 
                    inner join IDSYS.SysInstallation SI on SI.SysInstallationID = SIS.SysInstallation_Id where InstallationKey = 'DisplayName'";
                    sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    strSQL = "SELECT OFFICENAME as Name, OFFADDRESS as Address, OFPOSTALNO as PostalNO, OFFPADDR as PostalName FROM MYOFFICE";
                    sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
				else if (EPRsystem == EPRtypes.Vision)
				{
					if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
					strSQL = @"Select C.CONTACT_ID as ContactI D, C.Pat_ID as PatientID, C.Owner_ID as Signature, C.WRITER_ID as CareProviderID, 
                                  D.Diag_Code as DiagCode, D.Diag_Name as DiagText, D.DIAGSYS_ID as DiagVersion, C.Cont_TS as xDate
                                  from DIAGCONT DC, CONTACT C, DIAGNOSIS D ";
					sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
				}
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    // This source has no postal name column, so PostalName is returned as an empty
                    // string.
                    strSQL = "SELECT STEDNAVN as Name, STEDADR as Address, STEDPNR as PostalNO, '' as PostalName  FROM TBL00063";
                    sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    strSQL = "Select name as Name, address as Address, PostalNO, PostalName from Practice";
                    sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                else if (EPRsystem == EPRtypes.Opus)
                {
                    if (connOleDb.State.Equals(System.Data.ConnectionState.Closed)) connOleDb.Open();
                    strSQL = @"SELECT Patient_ID as PatientID, RegDate AS xDate, '' as DiagCode, FieldName DiagText, '' as DiagVersion, 
                    Employee_ID as CareProviderID, [User_ID] as Signature, '' as ContactID
                    FROM HealthProp
                    inner join HealthField on HealthProp.HealthField_ID=HealthField.HealthFieldID
                    inner join 
                        (SELECT MAX(Patient_ID) as Patient_ID, Max(HealthID) as HealthID, MAX(RegDate) as RegDate, MAX([USER_ID]) as [User_ID],
						MAX(UseOfMedication) as UseOfMedication, MAX(Notes) as Notes, MAX(Employee_ID) as Employee_ID 
						from Health ";
                    sourceTable = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }

                // Each source row must carry the four aliased columns. DBNull values are not
                // copied, so those fields stay DBNull in the new row, and other values are
                // trimmed, for example " A " becomes "A".
                foreach (DataRow row in sourceTable.Rows)
				{
					DataRow returnRow = returnTable.NewRow();
					if (row["Name"] != System.DBNull.Value) returnRow["Name"] = row["Name"].ToString().Trim();
					if (row["Address"] != System.DBNull.Value) returnRow["Address"] = row["Address"].ToString().Trim();
					if (row["PostalNO"] != System.DBNull.Value) returnRow["PostalNO"] = row["PostalNO"].ToString().Trim();
					if (row["PostalName"] != System.DBNull.Value) returnRow["PostalName"] = row["PostalName"].ToString().Trim();
					returnTable.Rows.Add(returnRow);
				}

                return EPRtables;
            }
            catch (Exception)
            {
                // Rethrows with the original stack trace kept.
                throw;
            }
        }

    }

}

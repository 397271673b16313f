/*
 * Builds one uniform "Product" table of billed product lines from several patient-record database
 * layouts, and can reduce that table to a set of distinct keys. Both query methods follow the same
 * path. A WHERE template with the placeholder words DateField, FromDate, ToDate, PatientID and
 * CareProviderID is rewritten for each EPRtypes value into that layout's column names and
 * date-literal syntax. One SELECT then aliases the layout's columns to a common set (PatientID,
 * xDate, xHour, xMinute, CareProviderID, Signature, ProductPrice, ProductCode, ContactID). A
 * shared loop copies each result row into the string columns of the new table.
 * LoadPatientProductsToDictionary calls GetProductData on a fresh DataSet and reduces its rows to
 * keys.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Data.OleDb;
using System.Windows.Forms;

using System.Collections.Generic;

using RaltaZa.Functions.Utilities;
using RaltaZa.Enumerations;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
	/// <summary>
	/// Holds no state; each method works only on its arguments and the connection passed in.
	/// </summary>
	public static class Product
	{
		/// <summary>
		/// Adds a table named Product to EPRtables, fills it from the layout chosen by EPRsystem
		/// and returns the same DataSet. PatientID and CareProviderID are raw SQL condition
		/// fragments, not values. Each is wrapped in " AND (...)" and its placeholder word is later
		/// replaced by a column name, so PatientID "PatientID='42'" becomes " AND (r.ID='42')" in
		/// the second branch. Pass "" to skip a filter. Only rows with a non-empty product code are
		/// kept, and an EPRsystem matching no branch yields an empty table that still has its
		/// columns.
		/// </summary>
		public static DataSet GetProductData(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, 
			OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
		{
			try
			{
				// The words in this template are placeholders that each branch replaces by plain
				// text substitution; the date bounds become literals in that layout's own syntax.
				string sqlWhereStatement = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "") sqlWhereStatement = sqlWhereStatement + " AND (" + PatientID + ")";
				if(CareProviderID != "") sqlWhereStatement = sqlWhereStatement + " AND (" + CareProviderID + ")";
				
				DataTable dtProduct = new DataTable();
				// Tables.Add throws DuplicateNameException if the DataSet already holds a table
				// named Product, so each call needs a set without one. All seven columns are
				// strings, so dates, prices and codes are stored as text.
				dtProduct = EPRtables.Tables.Add("Product");
                dtProduct.Columns.AddRange(new DataColumn[] { new DataColumn("Date", typeof(string)), 
					new DataColumn("PatientID", typeof(string)), new DataColumn("CareProviderID", typeof(string)), 
					new DataColumn("Signature", typeof(string)), new DataColumn("ProductCode", typeof(string)),
					new DataColumn("ProductPrice", typeof(string)), new DataColumn("ContactID", typeof(string))});

				string strSelect = "";

				DataTable dtEPR = new DataTable();
				// dtTemp holds a user lookup table only in branches that query one; elsewhere it
				// stays an empty table but is still passed to OperatorIDtoInit in the row loop.
				DataTable dtTemp = new DataTable();
				#region EPRtype specific query
				if(EPRsystem == EPRtypes.Infodoc)
				{
					// The connection is opened only when closed and is left open on return, so
					// closing it stays with the caller.
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
						
					// These SysUserID/Signature pairs become dtTemp for the later OperatorIDtoInit
					// calls.
					strSelect = "Select SysUserID, Signature FROM IDSYS.SysUser";
					
					dtTemp = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);

					// The care provider filter is mapped onto the grouped signature from the
					// MinUserID subquery. The upper date bound gets 23:59:59 so the whole ToDate
					// day is included.
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "MinUserID.Signature");
					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "IDSYS.OEKFAKTURA.Ordredato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // MinUserID groups users by signature and keeps the lowest SysUserID, so an
                    // invoice signature joins to exactly one user even when several users share
                    // it; that id is returned as both Signature and CareProviderID. CONVERT style
                    // 114 cut to five characters gives hh:mi, whose characters 1-2 and 4-5 become
                    // xHour and xMinute.
                    strSelect = "SELECT IDSYS.OEKFAKTURA.FakturaNr as RKORTNR, MinUserID.SysUserID AS Signature, MinUserID.SysUserID AS CareProviderID,  \r\n" +
                            "                            IDSYS.JOUKART.RegKontaktID as PatientID, '' as ContactID, \r\n" +
							"                            IDSYS.OEKFAKTURA.Ordredato as xDate,\r\n" +
							"                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 1, 2) AS xHour,\r\n" +
							"                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 4, 2) AS xMinute,\r\n" +
							"                            IDSYS.OEKFAKTLINJE.Varenr as ProductCode, \r\n" +
							"                            IDSYS.OEKFAKTLINJE.Antall, IDSYS.OEKFAKTLINJE.Pris as ProductPrice, pst.Belop as TOTALSUM FROM IDSYS.OEKFAKTURA\r\n" +
							"                            INNER JOIN (SELECT * FROM IDSYS.OEKPOSTER WHERE Sumbelop=1) pst ON pst.FakturaNR = IDSYS.OEKFAKTURA.FakturaNr\r\n" +
							"                            INNER JOIN (SELECT Signature, MIN(SysUserID) AS SysUserID FROM IDSYS.SYSUSER GROUP BY Signature) MinUserID ON MinUserID.Signature = IDSYS.OEKFAKTURA.Signatur\r\n" +
							"                            INNER JOIN IDSYS.OEKFAKTLINJE ON IDSYS.OEKFAKTLINJE.FakturaID = IDSYS.OEKFAKTURA.ID \r\n" +
                            "                            INNER JOIN IDSYS.JOUKART ON IDSYS.JOUKART.JouKartID = IDSYS.OEKFAKTURA.JourKartId " + sqlWhereStatement + " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.OEKFAKTURA.Ordredato";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
				}
				else if(EPRsystem == EPRtypes.SystemX)
				{
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

					// Dates use yyyy-MM-dd literals, and the upper bound has no time part.
					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "r.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
					
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "r.ID").Replace("CareProviderID", "r.INIT");

					// r.KL is returned as both xHour and xMinute. When it is longer than two
					// characters, the row loop uses it alone as hour-and-minute text, so a value
					// such as "09:30" gives "yyyyMMdd 09:30:00". The MAKULERT='N' condition is
					// appended after the caller's filters, and the price is the sum of three
					// columns.
					strSelect = "SELECT r.ID as PatientID, r.DATO as xDate,   \r\n" +
							"                            r.KL AS xHour, \r\n" +
							"                            r.KL AS xMinute,  \r\n" +
							"                            r.INIT as CareProviderID, r.INIT AS Signature,  \r\n" +
							"                            t.EGAND + t.TILLEGG + t.FORBRUK as ProductPrice, \r\n" +
							"                            t.TAKSTNR as ProductCode, '' as ContactID    \r\n" +
							"                            FROM REGNTAXT t JOIN REGNKORT r ON t.RKORTNR=r.RKORTNR " + sqlWhereStatement + " AND r.MAKULERT='N' ORDER BY r.ID, r.DATO";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);

				}
				else if(EPRsystem == EPRtypes.Vision)
				{
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
						
					// These USER_ID/USER_INITIALS pairs become dtTemp for the OperatorIDtoInit
					// calls.
					strSelect = "Select USER_ID, USER_INITIALS FROM SYS_USER";
					
					dtTemp = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
					
					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "c.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
					
					// The care provider clause is removed by deleting the exact text that was
					// appended, so CareProviderID has no effect in this branch. When
					// CareProviderID is empty, the Replace finds nothing to remove.
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "Pat_ID").Replace(" AND (" + CareProviderID + ")","");

					// The four tables are joined through conditions added to the WHERE text, and
					// bills whose PB_STATE is 4 are left out. to_char gives two-digit xHour and
					// xMinute. This is the only branch here whose ContactID carries a real value;
					// the others select ''.
					strSelect = "SELECT r.PB_ID, c.PAT_ID as PatientID, c.CONT_TS as xDate, \r\n" +
								"                                to_char(c.CONT_TS, 'HH24') AS xHour, \r\n" +
								"                                to_char(c.CONT_TS, 'MI') AS xMinute, \r\n" +
								"                                r.PB_REFUNDAMOUNT + r.PB_DEBITORAMOUNT as ProductPrice, \r\n" +
                                "                                t.RUS_RATE as ProductCode, t1.SHUS_AMOUNT, c.OWNER_ID as Signature, r.PB_CREATOR as CareProviderID, c.CONTACT_ID as ContactID \r\n" +
                                "                                FROM PATIENT_BILL r, CONTACT c, RATE_USAGE t, SHARE_USAGE t1 " + sqlWhereStatement + " and r.PB_STATE <> 4 \r\n" +
                                "                                and (c.CONTACT_ID=r.PB_CONTACT) AND (r.PB_ID=t.RUS_PATIENT_BILL) AND (t.RUS_ID=t1.SHUS_RATEUSAGE) \r\n" +
                                "                                ORDER BY c.PAT_ID, c.CONT_TS";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
				}
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

                    // Dates become {MM/dd/yyyy} literals formatted with InvariantCulture, so the
                    // text does not depend on the machine's culture; neither bound has a time
                    // part.
                    sqlWhereStatement = sqlWhereStatement.Replace("DateField", "b.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").
                        Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");

                    // The PatientID word maps to the unqualified PASIENTID column, and the care
                    // provider clause is dropped as in the branch above.
                    sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "PASIENTID").Replace(" AND (" + CareProviderID + ")", "");

                    // KLOKKE is read as text: characters 1-2 become xHour and 4-5 become xMinute,
                    // skipping position 3. The LEFT OUTER JOIN keeps lines with no matching user,
                    // leaving Signature and CareProviderID null.
                    strSelect = "SELECT b.PASIENTID as PatientID, b.DATO as xDate, b.klokke,  \r\n" +
                            "                            SUBSTR(b.KLOKKE, 1, 2) AS xHour, \r\n" +
                            "                            SUBSTR(b.KLOKKE, 4, 2) AS xMinute,  \r\n" +
                            "                            d.SIGNATUR as CareProviderID, d.SIGNATUR AS Signature,  \r\n" +
                            "                            b.SUM as ProductPrice, a.TAKSTID as ProductCode, '' as ContactID    \r\n" +
                            "                            FROM TBL00041 a INNER JOIN \r\n" +
                            "                            TBL00039 b ON a.REGNRESDNT=b.REGNRESDNT LEFT OUTER JOIN \r\n" +
                            "                            TBL00002 d ON b.BRUKERID=d.ID " + sqlWhereStatement + " ORDER BY b.PASIENTID, b.DATO";

                    dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
                }
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State == ConnectionState.Closed) connOleDb.Open();

                    // The bounds use yyyyMMdd, with 23:59:59 on the upper one; the care provider
                    // clause is dropped here too.
                    sqlWhereStatement = sqlWhereStatement.Replace("DateField", "b.ContactDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").
                        Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "b.PatientID").Replace(" AND (" + CareProviderID + ")", "");

                    // patientbill and helfobill both come from ProductPrTypePrOrder with different
                    // customerOwnerAccountNo filters and are matched by order and product code.
                    // Because these are outer joins, a missing match makes that side's sum NULL,
                    // and NULL plus a number is NULL in SQL, so ProductPrice is left empty. A
                    // missing patientbill row also leaves ProductCode null, and the row loop then
                    // drops the line.
                    strSelect = "SELECT b.PatientID, b.ContactDate as xDate, \r\n" +
                    "                    SUBSTRING(CONVERT(VARCHAR(5),b.ContactDate,114), 1, 2) AS xHour, \r\n" +
                    "                    SUBSTRING(CONVERT(VARCHAR(5),b.ContactDate,114), 4, 2) AS xMinute, \r\n" +
                    "                    c.initials as CareProviderID, c.initials as [Signature],\r\n" +
					"                    patientbill.SumPatient+helfobill.SumHelfo as ProductPrice, patientbill.ProductCode, patientbill.NumOrdered, '' as ContactID   \r\n" +
					"                    FROM NAVBillDetail b \r\n" +
					"                    Left Outer Join \r\n" +
					"                    (Select OrderId, ProductCode, NumOrdered, TotalSum as SumPatient from ProductPrTypePrOrder where customerOwnerAccountNo = '1501') patientbill\r\n" +
					"\t\t\t\t\ton b.OrderId=patientbill.OrderId\r\n" +
					"                    Left Outer Join \r\n" +
					"                    (Select OrderId, ProductCode, TotalSum as SumHelfo from ProductPrTypePrOrder where customerOwnerAccountNo = '1502') helfobill\r\n" +
					"\t\t\t\t\ton patientbill.OrderId=helfobill.OrderId and patientbill.ProductCode=helfobill.ProductCode \r\n" +
                    "                    INNER JOIN UserPosition c ON b.responsiblePositionId=c.positionId " + sqlWhereStatement +
                    " ORDER BY b.patientid, b.ContactDate";

                    dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
                }
				#endregion
                // Every branch must select each alias read below, or the column lookup throws
                // here.
                foreach (DataRow dr in dtEPR.Rows)
                {
                    DataRow drProduct = dtProduct.NewRow();
                    if (dr["PatientID"] != System.DBNull.Value) drProduct["PatientID"] = dr["PatientID"].ToString().Trim();
                    // Date is built only when PatientID is present, and xDate must then hold a
                    // DateTime, or the cast throws.
                    if (dr["PatientID"] != System.DBNull.Value)
                    {
                        DateTime dtDate = (DateTime)dr["xDate"];
                        // DBNull converts to "", so null hour and minute also take this branch and
                        // the time comes from xDate itself. Otherwise, xHour "09" and xMinute "30"
                        // give "yyyyMMdd 09:30:00".
                        if (dr["xHour"].ToString().Trim() == "" & dr["xMinute"].ToString().Trim() == "")
                        {
                            drProduct["Date"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        else
                        {
                            if (dr["xHour"].ToString().Trim().Length > 2)
                            {
                                drProduct["Date"] = dtDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":00";
                            }
                            else
                            {
                                drProduct["Date"] = dtDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":" + dr["xMinute"].ToString().Trim() + ":00";
                            }
                        }
                    }
                    // Both IDs are passed to OperatorIDtoInit with dtTemp, which is either the
                    // user table read above or the empty table.
                    if (dr["CareProviderID"] != System.DBNull.Value) drProduct["CareProviderID"] = StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), dtTemp);
                    if (dr["Signature"] != System.DBNull.Value) drProduct["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), dtTemp);

                    if (dr["ProductPrice"] != System.DBNull.Value) drProduct["ProductPrice"] = dr["ProductPrice"].ToString().Trim();
                    if (dr["ContactID"] != System.DBNull.Value) drProduct["ContactID"] = dr["ContactID"].ToString().Trim();
                    string strProductCode = "";
                    // The row is added only inside this block, so a row with a null or blank
                    // product code is built and then discarded.
                    if (dr["ProductCode"] != System.DBNull.Value)
                    {
                        strProductCode = dr["ProductCode"].ToString().Trim();
                        if (strProductCode.Length > 0)
                        {
                            drProduct["ProductCode"] = dr["ProductCode"].ToString().Trim();
                            dtProduct.Rows.Add(drProduct);
                        }
                    }
                }
				return EPRtables;
			}
			catch (Exception)
			{
				// A bare throw rethrows with the original stack trace. A failure after Tables.Add
				// leaves the partly filled Product table inside EPRtables.
				throw;
			}
		}

		/// <summary>
		/// Uses the same template, table and loop as GetProductData, but keeps every result row
		/// whatever its product code, and never writes the output CareProviderID column. Some
		/// queries differ: the third branch reads no user table and filters on c.Owner_ID, and the
		/// last one takes counts and sums from separate per-order tables with blank xHour and
		/// xMinute.
		/// </summary>
		public static DataSet GetProductDataSpecial(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, 
			OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
		{
			try
			{
				string sqlWhereStatement = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "") sqlWhereStatement = sqlWhereStatement + " AND (" + PatientID + ")";
				if(CareProviderID != "") sqlWhereStatement = sqlWhereStatement + " AND (" + CareProviderID + ")";
				
				DataTable dtProduct = new DataTable();
				dtProduct = EPRtables.Tables.Add("Product");
                dtProduct.Columns.AddRange(new DataColumn[] { new DataColumn("Date", typeof(string)), 
					new DataColumn("PatientID", typeof(string)), new DataColumn("CareProviderID", typeof(string)), 
					new DataColumn("Signature", typeof(string)), new DataColumn("ProductCode", typeof(string)),
					new DataColumn("ProductPrice", typeof(string)), new DataColumn("ContactID", typeof(string))});

				string strSelect = "";

				DataTable dtEPR = new DataTable();
				DataTable dtTemp = new DataTable();
				#region EPRtype specific query
				if(EPRsystem == EPRtypes.Infodoc)
				{
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
						
					strSelect = "Select SysUserID, Signature FROM IDSYS.SysUser";
					
					// These SysUserID/Signature pairs become dtTemp for the Signature conversion
					// in the loop below.
					dtTemp = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);

					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "MinUserID.Signature");
					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "IDSYS.OEKFAKTURA.Ordredato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    strSelect = "SELECT IDSYS.OEKFAKTURA.FakturaNr as RKORTNR, MinUserID.SysUserID AS Signature, MinUserID.SysUserID AS CareProviderID,  \r\n" +
                            "                            IDSYS.JOUKART.RegKontaktID as PatientID, '' as ContactID, \r\n" +
							"                            IDSYS.OEKFAKTURA.Ordredato as xDate,\r\n" +
							"                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 1, 2) AS xHour,\r\n" +
							"                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 4, 2) AS xMinute,\r\n" +
							"                            IDSYS.OEKFAKTLINJE.Varenr as ProductCode, \r\n" +
							"                            IDSYS.OEKFAKTLINJE.Antall, IDSYS.OEKFAKTLINJE.Pris as ProductPrice, pst.Belop as TOTALSUM FROM IDSYS.OEKFAKTURA\r\n" +
							"                            INNER JOIN (SELECT * FROM IDSYS.OEKPOSTER WHERE Sumbelop=1) pst ON pst.FakturaNR = IDSYS.OEKFAKTURA.FakturaNr\r\n" +
							"                            INNER JOIN (SELECT Signature, MIN(SysUserID) AS SysUserID FROM IDSYS.SYSUSER GROUP BY Signature) MinUserID ON MinUserID.Signature = IDSYS.OEKFAKTURA.Signatur\r\n" +
							"                            INNER JOIN IDSYS.OEKFAKTLINJE ON IDSYS.OEKFAKTLINJE.FakturaID = IDSYS.OEKFAKTURA.ID \r\n" +
                            "                            INNER JOIN IDSYS.JOUKART ON IDSYS.JOUKART.JouKartID = IDSYS.OEKFAKTURA.JourKartId " + sqlWhereStatement + " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.OEKFAKTURA.Ordredato";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
				}
				else if(EPRsystem == EPRtypes.SystemX)
				{
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "r.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
					
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "r.ID").Replace("CareProviderID", "r.INIT");

					strSelect = "SELECT r.ID as PatientID, r.DATO as xDate,   \r\n" +
							"                            r.KL AS xHour, \r\n" +
							"                            r.KL AS xMinute,  \r\n" +
							"                            r.INIT as CareProviderID, r.INIT AS Signature,  \r\n" +
							"                            t.EGAND + t.TILLEGG + t.FORBRUK as ProductPrice, \r\n" +
							"                            t.TAKSTNR as ProductCode, '' as ContactID    \r\n" +
							"                            FROM REGNTAXT t JOIN REGNKORT r ON t.RKORTNR=r.RKORTNR " + sqlWhereStatement + " AND r.MAKULERT='N' ORDER BY r.ID, r.DATO";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);

				}
				else if(EPRsystem == EPRtypes.Vision)
				{
					// No user table is read here, so Signature values reach OperatorIDtoInit with
					// the empty dtTemp.
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();
					
					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "c.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").
						Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
					
					// Unlike GetProductData, the care provider placeholder is kept and mapped to
					// c.Owner_ID, so CareProviderID does filter in this branch.
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "c.Pat_ID").Replace("CareProviderID", "c.Owner_ID");

					// There is no SHARE_USAGE join and no CareProviderID alias; the loop in this
					// method does not read that column.
					strSelect = "SELECT r.PB_ID, c.PAT_ID as PatientID, c.CONT_TS as xDate, \r\n" +
								"                                to_char(c.CONT_TS, 'HH24') AS xHour, \r\n" +
								"                                to_char(c.CONT_TS, 'MI') AS xMinute, \r\n" +
								"                                r.PB_REFUNDAMOUNT + r.PB_DEBITORAMOUNT as ProductPrice, \r\n" +
								"                                t.RUS_RATE as ProductCode, c.OWNER_ID as Signature, c.CONTACT_ID as ContactID \r\n" +
								"                                FROM PATIENT_BILL r, CONTACT c, RATE_USAGE t " + sqlWhereStatement + " and r.PB_STATE <> 4 \r\n" +
								"                                and (c.CONTACT_ID=r.PB_CONTACT) AND (r.PB_ID=t.RUS_PATIENT_BILL) \r\n" +
								"                                ORDER BY c.PAT_ID, c.CONT_TS";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
				}
				else if(EPRsystem == EPRtypes.Winmed2)
				{
					if(connOleDb.State.Equals(ConnectionState.Closed)) connOleDb.Open();

					sqlWhereStatement = sqlWhereStatement.Replace("DateField", "b.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").
						Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
					
					// The PatientID placeholder maps to PASIENTID, and the care provider clause is
					// deleted by its exact appended text.
					sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "PASIENTID").Replace(" AND (" + CareProviderID + ")","");

					strSelect = "SELECT b.PASIENTID as PatientID, b.DATO as xDate, b.klokke,  \r\n" +
							"                            SUBSTR(b.KLOKKE, 1, 2) AS xHour, \r\n" +
							"                            SUBSTR(b.KLOKKE, 4, 2) AS xMinute,  \r\n" +
							"                            d.SIGNATUR as CareProviderID, d.SIGNATUR AS Signature,  \r\n" +
							"                            b.SUM as ProductPrice, a.TAKSTID as ProductCode, '' as ContactID    \r\n" +
							"                            FROM TBL00041 a INNER JOIN \r\n" +
							"                            TBL00039 b ON a.REGNRESDNT=b.REGNRESDNT LEFT OUTER JOIN \r\n" +
							"                            TBL00002 d ON b.BRUKERID=d.ID " + sqlWhereStatement + " ORDER BY b.PASIENTID, b.DATO";

					dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
				}
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State == ConnectionState.Closed) connOleDb.Open();

                    sqlWhereStatement = sqlWhereStatement.Replace("DateField", "b.ContactDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").
                        Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");

                    sqlWhereStatement = sqlWhereStatement.Replace("PatientID", "b.PatientID").Replace(" AND (" + CareProviderID + ")", "");

                    // Blank xHour and xMinute make the loop take the time of ContactDate itself. s
                    // is joined by OrderId alone, so every product line of an order carries the
                    // TotalSum of its matching s row.
                    strSelect = "SELECT b.PatientID, b.ContactDate as xDate, '' as xHour, '' as xMinute, \r\n" +
                    "                    c.initials as CareProviderID, c.initials as [Signature],\r\n" +
					"                    s.TotalSum as ProductPrice, a.code as ProductCode, a.NumOrdered, '' as ContactID   \r\n" +
					"                    FROM NAVBillDetail b INNER JOIN NumOrderedPrProudctPrOrder a ON a.OrderId = b.OrderId\r\n" +
					"                    INNER JOIN SumSaleAccountPrOrder s ON s.OrderId = b.OrderId \r\n" +
                    "                    INNER JOIN UserPosition c ON b.responsiblePositionId=c.positionId " + sqlWhereStatement +
                    " ORDER BY b.patientid, b.ContactDate";

                    dtEPR = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(strSelect, connOleDb);
                }
				#endregion
				foreach(DataRow dr in dtEPR.Rows)
				{
					DataRow drProduct = dtProduct.NewRow();
					// Both the PatientID copy and the Date build below need a non-null PatientID;
					// without it, the row is still added with a null Date.
					if(dr["PatientID"] != System.DBNull.Value) drProduct["PatientID"] = dr["PatientID"].ToString().Trim();
					if(dr["PatientID"] != System.DBNull.Value)
					{
						DateTime dtDate = (DateTime)dr["xDate"];
						if(dr["xHour"].ToString().Trim() == "" & dr["xMinute"].ToString().Trim() == "")
						{
                            drProduct["Date"] = dtDate.ToString("yyyyMMdd HH:mm:ss");
						}
						else
						{
							if(dr["xHour"].ToString().Trim().Length > 2)
							{
								drProduct["Date"] = dtDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":00";
							}
							else
							{
								drProduct["Date"] = dtDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":" + dr["xMinute"].ToString().Trim() + ":00";
							}
						}
					}
					// Only Signature goes through OperatorIDtoInit here; the CareProviderID column
					// is never written by this method.
					if(dr["Signature"] != System.DBNull.Value) drProduct["Signature"] = StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), dtTemp);
					if(dr["ProductCode"] != System.DBNull.Value) drProduct["ProductCode"] = dr["ProductCode"].ToString().Trim();
					if(dr["ProductPrice"] != System.DBNull.Value) drProduct["ProductPrice"] = dr["ProductPrice"].ToString().Trim();
					string strContactID = "";
					if(dr["ContactID"] != System.DBNull.Value) strContactID = dr["ContactID"].ToString().Trim();

					// Every row is added, including rows with no product code or no PatientID.
					dtProduct.Rows.Add(drProduct);
				}
				return EPRtables;
			}
			catch (Exception)
			{
				throw;
			}
		}

		/// <summary>
		/// Runs GetProductData on a new DataSet and reduces its rows to a set of distinct keys;
		/// every value stored is an empty string.
		/// </summary>
		public static Dictionary<string, string> LoadPatientProductsToDictionary(EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument,
			OleDbConnection connOleDb, OdbcConnection connOdbc)
		{
			Dictionary<string,string> dcProducts=new Dictionary<string,string>();
			// A fresh DataSet means Tables[0] is the Product table and Tables.Add cannot collide
			// with an existing one.
			DataSet dsProducts = new DataSet();

			dsProducts = RaltaZa.Functions.EPRDatabaseRelated.Product.GetProductData(
				EPRsystem,
				PatientID,
				CareProviderID,
				FromDate,
				ToDate,
				Argument,
				connOleDb,
				connOdbc,
				dsProducts);

			string strKey="";
			foreach(DataRow dr in dsProducts.Tables[0].Rows)
			{
				if(dr["PatientID"] != System.DBNull.Value) 
				{
					// For PatientID "42", a Date whose first eight characters are D, Signature
					// "AB" and ProductCode "X1", the key becomes "42#D#AB#X1#AB". The signature
					// appears twice because it is also appended to the code part.
					strKey = dr["PatientID"].ToString().Trim()+"#";

					if(dr["Date"] != System.DBNull.Value) 
					{
						// Substring(0,8) keeps only the yyyyMMdd part, so lines of one patient,
						// day, signature and code collapse into one key whatever their time.
						strKey+= dr["Date"].ToString().Substring(0,8);

						string strSignatur="";
						if(dr["Signature"] != System.DBNull.Value) strSignatur = dr["Signature"].ToString(); 
						
						strKey+= "#"+strSignatur;

						string strProductCode="";

						if(dr["ProductCode"] != System.DBNull.Value) 
						{
							strProductCode=dr["ProductCode"].ToString().Trim()+"#"+strSignatur;
						}
						strKey+= "#"+strProductCode;

						// The ContainsKey check prevents the ArgumentException that Add throws on
						// a duplicate key. Rows with no code are skipped, although GetProductData
						// has already dropped those.
						if(!dcProducts.ContainsKey(strKey) & strProductCode!="") dcProducts.Add(strKey,"");
					}
				}

			}
			return dcProducts;
		}
	}
}

/*
 * Fetches billing lines from one of five record systems over OLE DB and puts them in a table named
 * "Product" with the columns Date, PatientID, CareProviderID, Signature, ProductCode, ProductPrice
 * and ContactID, all as strings. Each fetch method starts from a WHERE template with placeholder
 * tokens, rewrites the tokens into the chosen system's column names and literals, runs the query
 * through OleDBRelated.GetOleDbData, and then copies each result row into the Product table. The
 * two fetch methods differ in their queries and in which rows they keep.
 * LoadPatientProductsToDictionary runs GetProductData on a new DataSet and turns its rows into
 * composite keys. Both fetch methods add "Product" to the DataSet they are given, so a DataSet can
 * go through only one of them, and only once.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Collections.Generic;
using System.Windows.Forms;
using RaltaZa.Enumerations;
using RaltaZa.Functions.Utilities;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Has no state of its own: every method works only on its arguments. A connection that is
    /// closed is opened, and GetOleDbData's CommandBehavior.CloseConnection closes it again once
    /// the rows are loaded.
    /// </summary>
    public static class Product
    {
        /// <summary>
        /// This function returns a data set containing products received by a set of patients during a set intervall. Date should be on the format: yyyyMMdd
        /// </summary>
        /// <param name="PatientID">Constraint specifying the set of patients for which products will be returned.</param>
        /// <param name="FromDate">The beginning of the intervall for which products will be returned.</param>
        /// <param name="ToDate">The end of the intervall for which products will be returned.</param>
        /// <returns></returns>
        public static DataSet GetProductData(RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            // Any exception from opening the connection, running a query or converting a row
            // reaches the caller unchanged through the bare rethrow. By then the Product table may
            // already have been added to EPRtables.
            try
            {
                // DateField, FromDate and ToDate are placeholder tokens that each branch below
                // swaps for its own date column and literals. Because Replace works on the whole
                // string, the same swap also applies to any caller text appended next.
                string whereClause = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                // PatientID is SQL condition text written against the token PatientID and appended
                // raw in parentheses. For example, "PatientID='42'" becomes "r.ID='42'" after the
                // SystemX replacement. An empty string adds no condition.
                if (PatientID != "")
                    whereClause = whereClause + " AND (" + PatientID + ")";
                // Same scheme for the care-provider condition. The Vision, WinMed2 and WinMed3
                // branches later delete this appended text by exact match, so there it filters
                // nothing.
                if (CareProviderID != "")
                    whereClause = whereClause + " AND (" + CareProviderID + ")";

                DataTable productTable = new DataTable();
                // Tables.Add throws a DuplicateNameException if EPRtables already has a table
                // named "Product". The table belongs to EPRtables, and EPRtables is the object
                // returned.
                productTable = EPRtables.Tables.Add("Product");
                DataColumnCollection DataColumns = productTable.Columns;
                // Every column is a string, so Date holds text such as "yyyyMMdd HH:mm:ss" and
                // ProductPrice holds the database value's ToString form.
                DataColumn[] Columns = new DataColumn[]{	new DataColumn("Date", typeof(System.String)),
                                                            new DataColumn("PatientID", typeof(System.String)),
                                                            new DataColumn("CareProviderID", typeof(System.String)),
                                                            new DataColumn("Signature", typeof(System.String)),
                                                            new DataColumn("ProductCode", typeof(System.String)),
                                                            new DataColumn("ProductPrice", typeof(System.String)),
                                                            new DataColumn("ContactID", typeof(System.String))};
                DataColumns.AddRange(Columns);

                string strSQL = "";
                // If EPRsystem matches none of the five branches, this stays an empty table with
                // no rows. The loop then does nothing and an empty Product table is returned.
                DataTable EPRdata = new DataTable();
                // Only the Infodoc and Vision branches load operator rows into this. The other
                // branches pass this empty table to OperatorIDtoInit.
                DataTable OperatorData = new DataTable();
                DataRow NewRow;
                DateTime productDate;
                string productCode = "";
                #region Infodoc
                if (EPRsystem == EPRtypes.Infodoc) //Infodoc
                {
                    // GetOleDbData opens the connection again itself when needed. Its reader
                    // closes the connection after each load, so the second Infodoc query runs on a
                    // reopened connection.
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    strSQL = "Select SysUserID, Signature FROM IDSYS.SysUser";
                    // Loads the ID-to-signature pairs that OperatorIDtoInit later receives along
                    // with the selected SysUserID values.
                    OperatorData = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    // The care-provider token maps to MinUserID.Signature, so a care-provider
                    // condition compares against signatures, while the CareProviderID column
                    // selected below holds SysUserID.
                    whereClause = whereClause.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "MinUserID.Signature");
                    // ToDate gets " 23:59:59" so orders placed at any time on the last day fall
                    // inside the range. With FromDate and ToDate on the same day, the window runs
                    // from that day's midnight to 23:59:59.
                    whereClause = whereClause.Replace("DateField", "IDSYS.OEKFAKTURA.Ordredato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // MinUserID groups users by Signature and keeps the smallest SysUserID, so
                    // each invoice signature joins exactly one user row. Only postings with
                    // Sumbelop=1 join through pst, so invoices without such a posting are dropped.
                    // CONVERT style 114 gives hh:mi:ss:mmm, and VARCHAR(5) cuts it to "hh:mi".
                    // Characters 1-2 then become xHour and characters 4-5 become xMinute.
                    strSQL = @"SELECT IDSYS.OEKFAKTURA.FakturaNr as RKORTNR, MinUserID.SysUserID AS Signature, MinUserID.SysUserID AS CareProviderID,  
                            IDSYS.JOUKART.RegKontaktID as PatientID, '' as ContactID, 
                            IDSYS.OEKFAKTURA.Ordredato as xDate,
                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 1, 2) AS xHour,
                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 4, 2) AS xMinute,
                            IDSYS.OEKFAKTLINJE.Varenr as ProductCode, 
                            IDSYS.OEKFAKTLINJE.Antall, IDSYS.OEKFAKTLINJE.Pris as ProductPrice, pst.Belop as TOTALSUM FROM IDSYS.OEKFAKTURA
                            INNER JOIN (SELECT * FROM IDSYS.OEKPOSTER WHERE Sumbelop=1) pst ON pst.FakturaNR = IDSYS.OEKFAKTURA.FakturaNr
                            INNER JOIN (SELECT Signature, MIN(SysUserID) AS SysUserID FROM IDSYS.SYSUSER GROUP BY Signature) MinUserID ON MinUserID.Signature = IDSYS.OEKFAKTURA.Signatur
                            INNER JOIN IDSYS.OEKFAKTLINJE ON IDSYS.OEKFAKTLINJE.FakturaID = IDSYS.OEKFAKTURA.ID 
                            INNER JOIN IDSYS.JOUKART ON IDSYS.JOUKART.JouKartID = IDSYS.OEKFAKTURA.JourKartId " + whereClause + " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.OEKFAKTURA.Ordredato";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                }
                #endregion
                #region SystemX
                else if (EPRsystem == EPRtypes.SystemX) //System-X
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Dates are written with dashes, and unlike the Infodoc, Vision and WinMed3
                    // branches, ToDate gets no time part here.
                    whereClause = whereClause.Replace("DateField", "r.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    whereClause = whereClause.Replace("PatientID", "r.ID").Replace("CareProviderID", "r.INIT");
                    // KL is selected as both xHour and xMinute. The conversion loop uses its
                    // length to decide how to build Date. Rows are limited to MAKULERT='N', and
                    // the price is the sum of three columns, so it is NULL if any of them is NULL.
                    strSQL = @"SELECT r.ID as PatientID, r.DATO as xDate,   
                            r.KL AS xHour, 
                            r.KL AS xMinute,  
                            r.INIT as CareProviderID, r.INIT AS Signature,  
                            t.EGAND + t.TILLEGG + t.FORBRUK as ProductPrice, 
                            t.TAKSTNR as ProductCode, '' as ContactID    
                            FROM REGNTAXT t JOIN REGNKORT r ON t.RKORTNR=r.RKORTNR " + whereClause + " AND r.MAKULERT='N' ORDER BY r.ID, r.DATO";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region Visma
                else if (EPRsystem == EPRtypes.Vision) //Visma
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // Vision's user ID and initials pairs, passed to OperatorIDtoInit for both the
                    // CareProviderID and Signature columns.
                    strSQL = "Select USER_ID, USER_INITIALS FROM SYS_USER";
                    OperatorData = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    whereClause = whereClause.Replace("DateField", "c.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    // The PatientID token becomes the unqualified Pat_ID. The appended
                    // care-provider condition is then removed by exact text match, so this query
                    // filters only by date and patient.
                    whereClause = whereClause.Replace("PatientID", "Pat_ID").Replace(" AND (" + CareProviderID + ")", "");
                    // The four tables are joined by conditions in the WHERE clause, so each bill
                    // appears once per matching rate usage and share usage pair. Bills with
                    // PB_STATE 4 are excluded. to_char with HH24 and MI gives two-digit hour and
                    // minute strings.
                    strSQL = @"SELECT r.PB_ID, c.PAT_ID as PatientID, c.CONT_TS as xDate, 
                                to_char(c.CONT_TS, 'HH24') AS xHour, 
                                to_char(c.CONT_TS, 'MI') AS xMinute, 
                                r.PB_REFUNDAMOUNT + r.PB_DEBITORAMOUNT as ProductPrice, 
                                t.RUS_RATE as ProductCode, t1.SHUS_AMOUNT, c.OWNER_ID as Signature, r.PB_CREATOR as CareProviderID, c.CONTACT_ID as ContactID 
                                FROM PATIENT_BILL r, CONTACT c, RATE_USAGE t, SHARE_USAGE t1 " + whereClause + @" and r.PB_STATE <> 4 
                                and (c.CONTACT_ID=r.PB_CONTACT) AND (r.PB_ID=t.RUS_PATIENT_BILL) AND (t.RUS_ID=t1.SHUS_RATEUSAGE) 
                                ORDER BY c.PAT_ID, c.CONT_TS";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region WinMed2
                else if (EPRsystem == EPRtypes.Winmed2) //WinMed2
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // The dates become braced month/day/year literals. InvariantCulture keeps the
                    // separator a slash whatever the machine's culture is. ToDate has no time
                    // part.
                    whereClause = whereClause.Replace("DateField", "b.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // As in Vision, the care-provider condition is stripped and only the patient
                    // token is mapped.
                    whereClause = whereClause.Replace("PatientID", "PASIENTID").Replace(" AND (" + CareProviderID + ")", "");
                    // The LEFT OUTER JOIN to the user table keeps invoice rows with no matching
                    // user, leaving CareProviderID and Signature null. The hour and minute are cut
                    // from KLOKKE at positions 1-2 and 4-5.
                    strSQL = @"SELECT b.PASIENTID as PatientID, b.DATO as xDate, b.klokke,  
                            SUBSTR(b.KLOKKE, 1, 2) AS xHour, 
                            SUBSTR(b.KLOKKE, 4, 2) AS xMinute,  
                            d.SIGNATUR as CareProviderID, d.SIGNATUR AS Signature,  
                            b.SUM as ProductPrice, a.TAKSTID as ProductCode, '' as ContactID    
                            FROM TBL00041 a INNER JOIN 
                            TBL00039 b ON a.REGNRESDNT=b.REGNRESDNT LEFT OUTER JOIN 
                            TBL00002 d ON b.BRUKERID=d.ID " + whereClause + " ORDER BY b.PASIENTID, b.DATO";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region WinMed3
                else if (EPRsystem == EPRtypes.WinMed3) //WinMed3
                {
                    if (connOleDb.State == ConnectionState.Closed)
                        connOleDb.Open();
                    // As in Infodoc, ToDate gets " 23:59:59" so the whole last day is included.
                    whereClause = whereClause.Replace("DateField", "b.ContactDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The care-provider condition is removed, so only date and patient filter
                    // these rows.
                    whereClause = whereClause.Replace("PatientID", "b.PatientID").Replace(" AND (" + CareProviderID + ")", "");
                    // patientbill and helfobill read the same order table under two account
                    // numbers, and ProductPrice is their sum. When there is no matching second
                    // row, the SQL sum is NULL and ProductPrice stays unset. When there is no
                    // patientbill row, ProductCode is NULL and the loop drops the row.
                    strSQL = @"SELECT b.PatientID, b.ContactDate as xDate, 
                    SUBSTRING(CONVERT(VARCHAR(5),b.ContactDate,114), 1, 2) AS xHour, 
                    SUBSTRING(CONVERT(VARCHAR(5),b.ContactDate,114), 4, 2) AS xMinute, 
                    c.initials as CareProviderID, c.initials as [Signature],
                    patientbill.SumPatient+helfobill.SumHelfo as ProductPrice, patientbill.ProductCode, patientbill.NumOrdered, '' as ContactID   
                    FROM NAVBillDetail b 
                    Left Outer Join 
                    (Select OrderId, ProductCode, NumOrdered, TotalSum as SumPatient from ProductPrTypePrOrder where customerOwnerAccountNo = '1501') patientbill
					on b.OrderId=patientbill.OrderId
                    Left Outer Join 
                    (Select OrderId, ProductCode, TotalSum as SumHelfo from ProductPrTypePrOrder where customerOwnerAccountNo = '1502') helfobill
					on patientbill.OrderId=helfobill.OrderId and patientbill.ProductCode=helfobill.ProductCode 
                    INNER JOIN UserPosition c ON b.responsiblePositionId=c.positionId " + whereClause + " ORDER BY b.patientid, b.ContactDate";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion

                // Copies each result row into the Product table, trimming text and assembling Date
                // from xDate plus the optional xHour and xMinute.
                foreach (DataRow dr in EPRdata.Rows)
                {
                    NewRow = productTable.NewRow();
                    if (dr["PatientID"] != DBNull.Value)
                        NewRow["PatientID"] = dr["PatientID"].ToString().Trim();
                    // Date is built only when PatientID is present. Rows without a patient keep
                    // Date unset, and LoadPatientProductsToDictionary skips them.
                    if (dr["PatientID"] != DBNull.Value)
                    {
                        // xDate must hold a DateTime here. A DBNull in it raises an
                        // InvalidCastException, which the catch rethrows.
                        productDate = ((DateTime)dr["xDate"]);
                        // Both parts empty (DBNull also gives "") means the time comes from xDate
                        // itself, as "yyyyMMdd HH:mm:ss".
                        if (dr["xHour"].ToString().Trim() == "" & dr["xMinute"].ToString().Trim() == "")
                        {
                            NewRow["Date"] = productDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        else
                        {
                            // An xHour longer than two characters is taken to carry minutes
                            // already. For example, "14:30" gives "yyyyMMdd 14:30:00", and xMinute
                            // is ignored.
                            if (dr["xHour"].ToString().Trim().Length > 2)
                            {
                                NewRow["Date"] = productDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":00";
                            }
                            else
                            {
                                // For example, xHour "09" and xMinute "05" give "yyyyMMdd
                                // 09:05:00". No zero padding is added, so a one-digit hour stays
                                // one digit.
                                NewRow["Date"] = productDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":" + dr["xMinute"].ToString().Trim() + ":00";
                            }
                        }
                    }
                    // The IDs are converted together with OperatorData. For systems that load no
                    // operator table, that table is empty.
                    if (dr["CareProviderID"] != DBNull.Value)
                        NewRow["CareProviderID"] = RaltaZa.Functions.Utilities.StringManipulation.OperatorIDtoInit(dr["CareProviderID"].ToString().Trim(), OperatorData);
                    if (dr["Signature"] != DBNull.Value)
                        NewRow["Signature"] = RaltaZa.Functions.Utilities.StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), OperatorData); ;
                    if (dr["ProductPrice"] != DBNull.Value)
                        NewRow["ProductPrice"] = dr["ProductPrice"].ToString().Trim();
                    if (dr["ContactID"] != DBNull.Value)
                        NewRow["ContactID"] = dr["ContactID"].ToString().Trim();

                    // Reset for each row so a code from the previous row cannot carry over.
                    productCode = "";
                    if (dr["ProductCode"] != DBNull.Value)
                    {
                        productCode = dr["ProductCode"].ToString().Trim();
                        // Only rows with a non-blank trimmed product code are added. Any other
                        // NewRow is never attached to the table and is simply discarded.
                        if (productCode.Length > 0)
                        {
                            NewRow["ProductCode"] = dr["ProductCode"].ToString().Trim();
                            productTable.Rows.Add(NewRow);
                        }
                    }
                }
                // Returns the DataSet that was passed in, now holding the filled Product table.
                return EPRtables;
            }
            catch (Exception) { throw; }
            finally { }
        }
        /// <summary>
        /// This function returns a data set containing products received by a set of patients during a set intervall. Date should be on the format: yyyyMMdd
        /// </summary>
        /// <param name="PatientID">Constraint specifying the set of patients for which products will be returned.</param>
        /// <param name="FromDate">The beginning of the intervall for which products will be returned.</param>
        /// <param name="ToDate">The end of the intervall for which products will be returned.</param>
        /// <returns></returns>
        public static DataSet GetProductDataSpecial(RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                // Uses the same placeholder-token scheme as GetProductData: date tokens plus raw
                // patient and care-provider conditions appended in parentheses.
                string whereClause = "WHERE (DateField>=FromDate AND DateField<=ToDate)";
                if (PatientID != "")
                    whereClause = whereClause + " AND (" + PatientID + ")";
                if (CareProviderID != "")
                    whereClause = whereClause + " AND (" + CareProviderID + ")";

                DataTable productTable = new DataTable();
                // Like GetProductData, this adds a table named "Product", so both methods cannot
                // share one DataSet.
                productTable = EPRtables.Tables.Add("Product");
                DataColumnCollection DataColumns = productTable.Columns;
                DataColumn[] Columns = new DataColumn[]{	new DataColumn("Date", typeof(System.String)),
                                                            new DataColumn("PatientID", typeof(System.String)),
                                                            new DataColumn("CareProviderID", typeof(System.String)),
                                                            new DataColumn("Signature", typeof(System.String)),
                                                            new DataColumn("ProductCode", typeof(System.String)),
                                                            new DataColumn("ProductPrice", typeof(System.String)),
                                                            new DataColumn("ContactID", typeof(System.String))};
                DataColumns.AddRange(Columns);

                string strSQL = "";
                DataTable EPRdata = new DataTable();
                // OperatorData is filled only by the Infodoc branch in this method. Vision here
                // passes an empty table to OperatorIDtoInit.
                DataTable OperatorData = new DataTable();
                DataRow NewRow;
                DateTime productDate;
                string SomethingToEnter = "";
                #region Infodoc
                if (EPRsystem == EPRtypes.Infodoc) //Infodoc
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    strSQL = "Select SysUserID, Signature FROM IDSYS.SysUser";
                    OperatorData = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                    whereClause = whereClause.Replace("PatientID", "IDSYS.JouKart.RegKontaktID").Replace("CareProviderID", "MinUserID.Signature");
                    whereClause = whereClause.Replace("DateField", "IDSYS.OEKFAKTURA.Ordredato").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    strSQL = @"SELECT IDSYS.OEKFAKTURA.FakturaNr as RKORTNR, MinUserID.SysUserID AS Signature, MinUserID.SysUserID AS CareProviderID,  
                            IDSYS.JOUKART.RegKontaktID as PatientID, '' as ContactID, 
                            IDSYS.OEKFAKTURA.Ordredato as xDate,
                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 1, 2) AS xHour,
                            SUBSTRING(CONVERT(VARCHAR(5),IDSYS.OEKFAKTURA.Ordredato,114), 4, 2) AS xMinute,
                            IDSYS.OEKFAKTLINJE.Varenr as ProductCode, 
                            IDSYS.OEKFAKTLINJE.Antall, IDSYS.OEKFAKTLINJE.Pris as ProductPrice, pst.Belop as TOTALSUM FROM IDSYS.OEKFAKTURA
                            INNER JOIN (SELECT * FROM IDSYS.OEKPOSTER WHERE Sumbelop=1) pst ON pst.FakturaNR = IDSYS.OEKFAKTURA.FakturaNr
                            INNER JOIN (SELECT Signature, MIN(SysUserID) AS SysUserID FROM IDSYS.SYSUSER GROUP BY Signature) MinUserID ON MinUserID.Signature = IDSYS.OEKFAKTURA.Signatur
                            INNER JOIN IDSYS.OEKFAKTLINJE ON IDSYS.OEKFAKTLINJE.FakturaID = IDSYS.OEKFAKTURA.ID 
                            INNER JOIN IDSYS.JOUKART ON IDSYS.JOUKART.JouKartID = IDSYS.OEKFAKTURA.JourKartId " + whereClause + " ORDER BY IDSYS.JOUKART.RegKontaktID, IDSYS.OEKFAKTURA.Ordredato";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);

                }
                #endregion
                #region SystemX
                else if (EPRsystem == EPRtypes.SystemX) //System-X
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // SystemX is handled as in GetProductData: dashed dates, no time part on
                    // ToDate, and the patient and care-provider tokens mapped to r.ID and r.INIT.
                    whereClause = whereClause.Replace("DateField", "r.DATO").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + "'");
                    whereClause = whereClause.Replace("PatientID", "r.ID").Replace("CareProviderID", "r.INIT");
                    strSQL = @"SELECT r.ID as PatientID, r.DATO as xDate,   
                            r.KL AS xHour, 
                            r.KL AS xMinute,  
                            r.INIT as CareProviderID, r.INIT AS Signature,  
                            t.EGAND + t.TILLEGG + t.FORBRUK as ProductPrice, 
                            t.TAKSTNR as ProductCode, '' as ContactID    
                            FROM REGNTAXT t JOIN REGNKORT r ON t.RKORTNR=r.RKORTNR " + whereClause + " AND r.MAKULERT='N' ORDER BY r.ID, r.DATO";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region Visma
                else if (EPRsystem == EPRtypes.Vision) //Visma
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    // ToDate gets " 23:59:59" so contacts on the last day are included.
                    whereClause = whereClause.Replace("DateField", "c.CONT_TS").Replace("FromDate", "'" + FromDate.ToString("yyyy-MM-dd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyy-MM-dd") + " 23:59:59'");
                    // Unlike GetProductData, the care-provider condition is kept here and applied
                    // to c.Owner_ID.
                    whereClause = whereClause.Replace("PatientID", "c.Pat_ID").Replace("CareProviderID", "c.Owner_ID");
                    // SHARE_USAGE is not joined here, so each bill appears once per rate usage
                    // rather than once per share usage.
                    strSQL = @"SELECT r.PB_ID, c.PAT_ID as PatientID, c.CONT_TS as xDate, 
                                to_char(c.CONT_TS, 'HH24') AS xHour, 
                                to_char(c.CONT_TS, 'MI') AS xMinute, 
                                r.PB_REFUNDAMOUNT + r.PB_DEBITORAMOUNT as ProductPrice, 
                                t.RUS_RATE as ProductCode, c.OWNER_ID as Signature, c.CONTACT_ID as ContactID 
                                FROM PATIENT_BILL r, CONTACT c, RATE_USAGE t " + whereClause + @" and r.PB_STATE <> 4 
                                and (c.CONTACT_ID=r.PB_CONTACT) AND (r.PB_ID=t.RUS_PATIENT_BILL) 
                                ORDER BY c.PAT_ID, c.CONT_TS";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region WinMed2
                else if (EPRsystem == EPRtypes.Winmed2) //WinMed2
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();
                    whereClause = whereClause.Replace("DateField", "b.DATO").Replace("FromDate", "{" + FromDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}").Replace("ToDate", "{" + ToDate.ToString("MM/dd/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "}");
                    // The care-provider condition is stripped, as in GetProductData's WinMed2
                    // branch.
                    whereClause = whereClause.Replace("PatientID", "PASIENTID").Replace(" AND (" + CareProviderID + ")", "");
                    strSQL = @"SELECT b.PASIENTID as PatientID, b.DATO as xDate, b.klokke,  
                            SUBSTR(b.KLOKKE, 1, 2) AS xHour, 
                            SUBSTR(b.KLOKKE, 4, 2) AS xMinute,  
                            d.SIGNATUR as CareProviderID, d.SIGNATUR AS Signature,  
                            b.SUM as ProductPrice, a.TAKSTID as ProductCode, '' as ContactID    
                            FROM TBL00041 a INNER JOIN 
                            TBL00039 b ON a.REGNRESDNT=b.REGNRESDNT LEFT OUTER JOIN 
                            TBL00002 d ON b.BRUKERID=d.ID " + whereClause + " ORDER BY b.PASIENTID, b.DATO";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion
                #region WinMed3
                else if (EPRsystem == EPRtypes.WinMed3) //WinMed3
                {
                    if (connOleDb.State == ConnectionState.Closed)
                        connOleDb.Open();
                    whereClause = whereClause.Replace("DateField", "b.ContactDate").Replace("FromDate", "'" + FromDate.ToString("yyyyMMdd") + "'").Replace("ToDate", "'" + ToDate.ToString("yyyyMMdd") + " 23:59:59'");
                    // The patient token maps to b.PatientID, and the appended care-provider text
                    // is removed.
                    whereClause = whereClause.Replace("PatientID", "b.PatientID").Replace(" AND (" + CareProviderID + ")", "");
                    // xHour and xMinute are selected as empty strings, so every WinMed3 row takes
                    // its full time from ContactDate through the "yyyyMMdd HH:mm:ss" case. The
                    // price comes from SumSaleAccountPrOrder rather than from the two account sums
                    // used in GetProductData.
                    strSQL = @"SELECT b.PatientID, b.ContactDate as xDate, '' as xHour, '' as xMinute, 
                    c.initials as CareProviderID, c.initials as [Signature],
                    s.TotalSum as ProductPrice, a.code as ProductCode, a.NumOrdered, '' as ContactID   
                    FROM NAVBillDetail b INNER JOIN NumOrderedPrProudctPrOrder a ON a.OrderId = b.OrderId
                    INNER JOIN SumSaleAccountPrOrder s ON s.OrderId = b.OrderId 
                    INNER JOIN UserPosition c ON b.responsiblePositionId=c.positionId " + whereClause + " ORDER BY b.patientid, b.ContactDate";
                    EPRdata = OleDBRelated.GetOleDbData(strSQL, connOleDb);
                }
                #endregion

                // Converts rows the same way as GetProductData, except that only Signature goes
                // through OperatorIDtoInit and rows are kept even when their product code is empty
                // or null.
                foreach (DataRow dr in EPRdata.Rows)
                {
                    NewRow = productTable.NewRow();
                    if (dr["PatientID"] != DBNull.Value)
                        NewRow["PatientID"] = dr["PatientID"].ToString().Trim();
                    if (dr["PatientID"] != DBNull.Value)
                    {
                        productDate = ((DateTime)dr["xDate"]);
                        if (dr["xHour"].ToString().Trim() == "" & dr["xMinute"].ToString().Trim() == "")
                        {
                            NewRow["Date"] = productDate.ToString("yyyyMMdd HH:mm:ss");
                        }
                        else
                        {
                            if (dr["xHour"].ToString().Trim().Length > 2)
                            {
                                NewRow["Date"] = productDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":00";
                            }
                            else
                            {
                                NewRow["Date"] = productDate.ToString("yyyyMMdd ") + dr["xHour"].ToString().Trim() + ":" + dr["xMinute"].ToString().Trim() + ":00";
                            }
                        }
                    }
                    // Converted together with OperatorData, which is empty for every system except
                    // Infodoc in this method.
                    if (dr["Signature"] != DBNull.Value)
                        NewRow["Signature"] = RaltaZa.Functions.Utilities.StringManipulation.OperatorIDtoInit(dr["Signature"].ToString().Trim(), OperatorData);
                    if (dr["ProductCode"] != DBNull.Value)
                        NewRow["ProductCode"] = dr["ProductCode"].ToString().Trim();
                    if (dr["ProductPrice"] != DBNull.Value)
                        NewRow["ProductPrice"] = dr["ProductPrice"].ToString().Trim();

                    SomethingToEnter = "";
                    if (dr["ContactID"] != DBNull.Value)
                        SomethingToEnter = dr["ContactID"].ToString().Trim();
                    // Every result row is added, including rows whose patient, date or product
                    // code is unset.
                    productTable.Rows.Add(NewRow);
                }
                return EPRtables;
            }
            catch (Exception) { throw; }
            finally { }
        }
        /// <summary>
        /// This function returns a dictionary from 'patientID#date#CareprovidersSignature#ProductCode#CareprovidersSignature' to an empty string.
        /// </summary>
        /// <param name="PatientID">Constraint specifying the set of patients for which products will be returned.</param>
        /// <param name="FromDate">The beginning of the intervall for which products will be returned.</param>
        /// <param name="ToDate">The end of the intervall for which products will be returned.</param>
        /// <returns></returns>
        public static Dictionary<string, string> LoadPatientProductsToDictionary(RaltaZa.Enumerations.EPRtypes EPRsystem, string PatientID, string CareProviderID, DateTime FromDate, DateTime ToDate, string Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            // Keys have the form patient#yyyyMMdd#signature#productcode#signature, and every value
            // is an empty string, so the dictionary acts as a set.
            Dictionary<string, string> D = new Dictionary<string, string>();
            DataSet DS = new DataSet();
            // A new DataSet is used, so Tables[0] below is the Product table that GetProductData
            // adds. Exceptions from GetProductData are not caught here.
            DS = RaltaZa.Functions.EPRDatabaseRelated.Product.GetProductData(EPRsystem, PatientID, CareProviderID, FromDate, ToDate, Argument, connOleDb, connOdbc, DS);
            string Key = "";
            // Rows without a PatientID or Date produce no key.
            foreach (DataRow dr in DS.Tables[0].Rows)
            {
                if (dr["PatientID"] != DBNull.Value)
                {
                    Key = dr["PatientID"].ToString().Trim() + "#";
                    if (dr["Date"] != DBNull.Value)
                    {
                        // Takes the first eight characters of Date, the yyyyMMdd part, so several
                        // products on the same day with the same signature and code collapse into
                        // one key.
                        Key = Key + dr["Date"].ToString().Substring(0, 8);
                        string CareProviderSignature = "";
                        if (dr["Signature"] != DBNull.Value)
                            CareProviderSignature = dr["Signature"].ToString();
                        Key = Key + "#" + CareProviderSignature;

                        string ProductCode = "";
                        if (dr["ProductCode"] != DBNull.Value)
                        {
                            // The signature is repeated after the product code. For example,
                            // patient "42", signature "AB" and code "K1" give
                            // "42#yyyyMMdd#AB#K1#AB".
                            ProductCode = dr["ProductCode"].ToString().Trim() + "#" + CareProviderSignature;
                        }
                        Key = Key + "#" + ProductCode;
                        // Duplicate keys are skipped instead of throwing. ProductCode is empty
                        // only when the code column is DBNull, and GetProductData does not keep
                        // such rows.
                        if (!D.ContainsKey(Key))
                            if (ProductCode != "")
                                D.Add(Key, "");
                    }
                }
            }
            // An empty dictionary is returned when GetProductData yields no rows, including when
            // EPRsystem matches no branch.
            return D;
        }
    }
}

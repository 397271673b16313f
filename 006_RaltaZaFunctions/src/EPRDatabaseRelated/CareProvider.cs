/*
 * Builds a "CareProvider" table inside a caller-supplied DataSet from the user tables of several
 * EPR systems, and turns that table into a signature-to-HPR lookup. GetCareProviderData picks a
 * per-system SQL query by EPRtypes, runs it over the OleDb connection, which it opens only if
 * closed, and copies each result row into one fixed set of string columns.
 * LoadCareProviderHPRToDictionary calls it with a new DataSet and reads back Signature and HPR.
 * GetCareProviderBirthnumbersW3 runs one fixed query and fills only HPR, DOB and PersonalNo. Both
 * table builders add a table named "CareProvider", so each DataSet can go through only one of them
 * once.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.Odbc;

using RaltaZa.Functions;
using RaltaZa.Functions.Utilities;
using RaltaZa.Enumerations;

namespace RaltaZa.Functions.EPRDatabaseRelated
{
    /// <summary>
    /// Stateless helpers: every method works only on its arguments and keeps nothing between calls.
    /// </summary>
    public static class CareProvider
    {
        /// <summary>
        /// Appends a "CareProvider" table to EPRtables2 with one row per query result and returns
        /// the same DataSet instance. Because of the outer joins to Identity and Position, one user
        /// can produce several rows, for example one per identifier or per position. No
        /// de-duplication is done.
        /// </summary>
        public static DataSet GetCareProviderBirthnumbersW3(OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables2)
        {
            //Create CareProvider table in the EPR Dataset:
            DataTable CareProvider_table2 = new DataTable();
            // Tables.Add(name) creates and returns the table, replacing the DataTable built on the
            // line above. It throws DuplicateNameException if the DataSet already holds a
            // "CareProvider" table.
            CareProvider_table2 = EPRtables2.Tables.Add("CareProvider");
            DataColumnCollection cols = CareProvider_table2.Columns;
            

                // The CASE expressions fill healthNo only when identifierTypeId is 1024 and her
                // only when it is 4, so a row carries at most one of them. Because LEN(NULL) > 0
                // is not true, the WHERE drops users with no matching Identity row, and the first
                // outer join behaves like an inner join.
                String selectString = @"SELECT     u.id, u.dob, u.personalno, CASE i.identifierTypeId WHEN 1024 THEN i.identifier END AS healthNo,
                                CASE i.identifierTypeId WHEN 4 THEN i.identifier END AS her
                                FROM         dbo.Users AS u LEFT OUTER JOIN
                                dbo.[Identity] AS i ON i.addressRootEntityId = u.addressRootEntityId LEFT OUTER JOIN
                                dbo.Position AS p ON p.userid = u.id
                                WHERE LEN(i.identifier) > 0";

                // Only the Closed state triggers Open. The connection is left open afterwards for
                // the caller to close.
                if (connOleDb.State.Equals(ConnectionState.Closed))
                    connOleDb.Open();
                DataTable tempData_table2 = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                
                // Every column is a string, so the dates are stored as text.
                cols.AddRange(new DataColumn[] { new DataColumn("HPR", typeof(String)), 
                                                 new DataColumn("DOB", typeof(String)),
                                                 new DataColumn("PersonalNo", typeof(String)) 
                                                });
            
                             

                // The lookups use "healthno" although the query alias is healthNo. DataRow name
                // lookup falls back to a case-insensitive match, so this still finds the column.
                foreach(DataRow tempRow in tempData_table2.Rows) {
                     DataRow newRow = CareProvider_table2.NewRow();
                     // HPR:
                     if (!(tempRow["healthno"] == System.DBNull.Value))
                         newRow["HPR"] = tempRow["healthno"].ToString().Trim();

                     // DOB:
                     if (!(tempRow["dob"] == System.DBNull.Value)) {
                         // The cast needs the provider to return the column as DateTime, or it
                         // throws InvalidCastException. For example, 9 March 1975 is stored as
                         // "19750309".
                         DateTime tempdate = (DateTime)tempRow["dob"];
                         newRow["DOB"] = tempdate.ToString("yyyyMMdd");
                     }
                     
                     // PersonalNo:
                     if (!(tempRow["personalno"] == System.DBNull.Value))
                         newRow["PersonalNo"] = tempRow["personalno"].ToString().Trim();

                     CareProvider_table2.Rows.Add(newRow);
                }
            

                return EPRtables2;
            
        }

        /// <summary>
        /// Fills a new "CareProvider" table in EPRtables with the care providers of the chosen EPR
        /// system and returns that same DataSet. CareProviderID is a filter expression, and its
        /// literal token "CareProviderID" is swapped for that system's signature or ID column. For
        /// example, "CareProviderID = 'ABC'" under SystemX becomes "WHERE (INIT = 'ABC')". An empty
        /// string means no filter.
        /// </summary>
        public static DataSet GetCareProviderData(EPRtypes EPRsystem, String CareProviderHPR, String CareProviderID, DateTime FromDate, DateTime ToDate, OleDbConnection connOleDb, OdbcConnection connOdbc, DataSet EPRtables)
        {
            try
            {
                String AddToBeginningOfWhere = "";

                // The filter text is pasted into the SQL as written, wrapped in parentheses so it
                // stays one condition.
                if (CareProviderID != "")
                    AddToBeginningOfWhere = "WHERE (" + CareProviderID + ")";

                //Create "CareProvider" table in EPR dataset:
                DataTable CareProvider_table = new DataTable();
                CareProvider_table = EPRtables.Tables.Add("CareProvider");
                DataColumnCollection cols = CareProvider_table.Columns;

                // One schema is shared by all systems, so the copy loop below can treat every
                // source the same way. Every column is typed String, including EPRsystem and the
                // flag columns.
                cols.AddRange(new DataColumn[] { new DataColumn("InternalCareProviderID", typeof(String)),
                                                 new DataColumn("Signature", typeof(String)),
                                                 new DataColumn("LastName", typeof(String)),
                                                 new DataColumn("FirstName", typeof(String)),
                                                 new DataColumn("DOB", typeof(String)),
                                                 new DataColumn("PersonalID", typeof(String)),
                                                 new DataColumn("Gender", typeof(String)),
                                                 new DataColumn("Address", typeof(String)),
                                                 new DataColumn("PostalCode", typeof(String)),
                                                 new DataColumn("HPR", typeof(String)),
                                                 new DataColumn("Active", typeof(String)),
                                                 new DataColumn("IsDoctor", typeof(String)),
                                                 new DataColumn("Title", typeof(String)),
                                                 new DataColumn("EPRsystem", typeof(String))
                                                });

                String selectString = "";
                // If EPRsystem matches none of the branches, this empty table with no columns is
                // what the loop walks. The result is an empty "CareProvider" table with no error.
                DataTable tempData_table = new DataTable();


                // Infodoc:
                if (EPRsystem == EPRtypes.Infodoc)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // String.Replace is ordinal and case-sensitive, so only the exact token
                    // "CareProviderID" in the filter is rewritten.
                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "IDSYS.SysUser.Signature");
                    selectString = @"SELECT IDsys.SysUser.SysUserID AS InternalCareProviderID, IDSYS.SysUser.Signature AS Signature, IDsys.RegKontakt.EtterNavn as LastName, IDsys.RegKontakt.ForNavn + ' ' + IDsys.RegKontakt.MellomNavn as FirstName, 
                                    IDSYS.RegKontakt.FodtDato as DOB, IDSYS.RegKontakt.Personnummer as PersonalID, IDSYS.RegKontakt.Kjonn as Gender, '' as IsDoctor,
                                    '' as Address, '' as PostalCode, IDSYS.RegKontakt.Identifikasjon as HPR, IDsys.SysUser.Flags as ActiveStatus,
                                    IDSYS.RegKontakt.Tittel as Title
                        FROM IDsys.RegKontakt INNER JOIN IDsys.SysUser ON IDsys.RegKontakt.RegKontaktID = IDsys.SysUser.RegContact_ID " + AddToBeginningOfWhere + " ORDER BY IDsys.SysUser.SysUserID";
                            
                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);

                }
                else if (EPRsystem == EPRtypes.SystemX)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Each branch first renames the filter token to its own column and then
                    // aliases its columns to the shared names that the loop reads.
                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "INIT");
                    selectString = String.Format(@"SELECT USERID AS InternalCareProviderID, INIT as Signature, USRFAMNAME as LastName, USRFRSTNAM as FirstName, 
                                DOB AS DOB, PERSNR as PersonalID, SEX as Gender, '' as IsDoctor,
                                KNAVN as Address, POSTALCODE as PostalCode, HPRNR AS HPR, ACTIVITY as ActiveStatus, '' as Title 
                                FROM BRUKERE " + AddToBeginningOfWhere + " ORDER BY USERID");
                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                    
                } // Vision:
                else if (EPRsystem == EPRtypes.Vision)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "User_Initials");
                    // No ORDER BY here, so the row order comes from the database. Unlike the other
                    // branches, IsDoctor is taken from UGRP_ID, and the extra User_Login column is
                    // never copied.
                    selectString = String.Format(@"SELECT User_ID AS InternalCareProviderID, User_Login, User_Title, User_Initials AS Signature, User_Lastname as LastName, User_Givenname as FirstName, 
                                    USER_DOB as DOB, USER_PERSONAL_NO as PersonalID, USER_SEX as Gender, UGRP_ID as IsDoctor,
                                    '' as Address, '' as PostalCode, USER_HPR_NO as HPR, USER_INACTIVE as ActiveStatus, USER_TITLE as Title
                                    FROM SYS_USER " + AddToBeginningOfWhere);

                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                }
                // WinMed 2:
                else if (EPRsystem == EPRtypes.Winmed2)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "SIGNATUR");
                    // Gender is the constant '0', which the gender mapping below leaves as "0".
                    selectString = String.Format(@"SELECT ID AS InternalCareProviderID, SIGNATUR as Signature, ETTERNAVN as LastName, FORNAVN as FirstName, 
                                FDATO AS DOB, PERSONNR as PersonalID, '0' as Gender, BRUKERTYPE as IsDoctor,
                                ADRESSE as Address, POSTNR as PostalCode, HELSENR AS HPR, AKTIV as ActiveStatus, '' as Title
                                FROM Tbl00002 " + AddToBeginningOfWhere + " ORDER BY ID");

                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                

                }
                // WinMed 3:
                else if (EPRsystem == EPRtypes.WinMed3)
                {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "SIGNATURE");
                    // DOB is always NULL for WinMed3, so the DOB column stays DBNull and
                    // PersonalID becomes an empty string.
                    selectString = String.Format(@"SELECT ID AS InternalCareProviderID, SIGNATURE as Signature, LASTNAME as LastName, FIRSTNAME as FirstName, 
                                    NULL AS DOB, '' as PersonalID, '0' as Gender, '' as Address, '' as PostalCode, 
                                    HEALTHNO AS HPR, op_status as ActiveStatus, userType as IsDoctor, '' as Title 
                                    FROM OPERATOR " + AddToBeginningOfWhere + " ORDER BY ID");

                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                } 
                // Opus:
                else if (EPRsystem == EPRtypes.Opus) {
                    if (connOleDb.State.Equals(ConnectionState.Closed))
                        connOleDb.Open();

                    // Opus filters on UserID, a column name that does not appear in its own select
                    // list.
                    AddToBeginningOfWhere = AddToBeginningOfWhere.Replace("CareProviderID", "UserID");
                    
                    // The query already has a WHERE on ActorType, so the filter's WHERE is turned
                    // into AND. That Replace hits every "WHERE" in the filter text, not only the
                    // leading one.
                    selectString = String.Format(@"SELECT ea.EmployeeNo AS InternalCareProviderID, ma.ActorID as Signature, FirstName, LastName, null AS DOB, null as PersonalID, 
                    '' as Gender, '' as Address, '' as PostalCode, null AS HPR, Active as ActiveStatus, null as IsDoctor, Title 
                    FROM MainActor ma Inner Join EmployeeActor ea on ma.ActorID=ea.ActorID 
                    WHERE ActorType='-10' " + AddToBeginningOfWhere.Replace("WHERE", "AND") + 
                    " ORDER BY InternalCareProviderID");

                    tempData_table = RaltaZa.Functions.Utilities.OleDBRelated.GetOleDbData(selectString, connOleDb);
                    String[] ATCodeArray = Functions.Utilities.StringManipulation.BuildATCodeArray();

                    DataTable PrescribingOtherCareProvider_table = tempData_table.Clone();                

                }

                // Every branch aliases the same column names, so this one loop serves all systems.
                // A query missing any alias read here would throw ArgumentException on the first
                // row.
                foreach (DataRow tempRow in tempData_table.Rows)
                {
                    DataRow newRow = CareProvider_table.NewRow();
                    // InternalCareProviderID
                    if (!(tempRow["InternalCareProviderID"] == System.DBNull.Value))
                        newRow["InternalCareProviderID"] = tempRow["InternalCareProviderID"].ToString().Trim();

                    // Signature
                    if (!(tempRow["Signature"] == System.DBNull.Value))
                        newRow["Signature"] = tempRow["Signature"].ToString().Trim();

                    // LastName:
                    newRow["LastName"] = tempRow["LastName"].ToString().Trim();

                    // FirstName:
                    if (!(tempRow["FirstName"] == System.DBNull.Value))
                        newRow["FirstName"] = tempRow["FirstName"].ToString().Trim();

                    // DOB
                    if (!(tempRow["DOB"] == System.DBNull.Value))
                    {
                        DateTime tempdate = (DateTime)tempRow["DOB"];
                        newRow["DOB"] = tempdate.ToString("yyyyMMdd");
                    }

                    // PersonalID
                    if (!(tempRow["PersonalID"] == System.DBNull.Value))
                        newRow["PersonalID"] = tempRow["PersonalID"].ToString().Trim();

                    // Gender
                    if (!(tempRow["Gender"] == System.DBNull.Value))
                        newRow["Gender"] = tempRow["Gender"].ToString().Trim().Replace("1", "M").Replace("2", "F");

                    // Address
                    if (!(tempRow["Address"] == System.DBNull.Value))
                        newRow["Address"] = tempRow["Address"].ToString().Trim();

                    // PostalCode
                    if (!(tempRow["PostalCode"] == System.DBNull.Value))
                        newRow["PostalCode"] = tempRow["PostalCode"].ToString().Trim();

                    // HPR
                    if (!(tempRow["HPR"] == System.DBNull.Value))
                        newRow["HPR"] = tempRow["HPR"].ToString().Trim();

                    // Active
                    if (!(tempRow["ActiveStatus"] == System.DBNull.Value))
                        newRow["Active"] = tempRow["ActiveStatus"].ToString().Trim().Replace("64", "True");

                    // Title
                    if (!(tempRow["Title"] == System.DBNull.Value))
                        newRow["Title"] = tempRow["Title"].ToString().Trim();


                    // IsDoctor
                    if (!(tempRow["IsDoctor"] == System.DBNull.Value)) {
                        // Lowercasing first makes the "lege" check case-insensitive, so "Lege" or
                        // "Overlege" ends as "True". A "1" turns into "True", and any other value
                        // stays lowercased, for example "2" stays "2" and a database "True"
                        // becomes "true".
                        String IsDoctortxt = tempRow["IsDoctor"].ToString().ToLower();
                        IsDoctortxt = IsDoctortxt.Replace("1", "True");
                        if (IsDoctortxt.IndexOf("lege") != -1)
                            IsDoctortxt = "True";

                        newRow["IsDoctor"] = IsDoctortxt.Trim();
                    }

                    // Tags every row with the source system, so tables from different systems can
                    // be told apart once merged.
                    newRow["EPRsystem"] = EPRsystem;

                    CareProvider_table.Rows.Add(newRow);
                }


                return EPRtables;
            }
            
            catch (Exception)
            {
                // A bare throw rethrows with the original stack trace, so callers see the same
                // exception they would get without the try.
                throw;
            }
        }


        /// <summary>
        /// Reads every care provider of the system with no filter and maps trimmed Signature to
        /// trimmed HPR. Rows whose Signature or HPR is DBNull are skipped, but an empty HPR string
        /// is still stored. Keys compare case-sensitively with the default comparer.
        /// </summary>
        public static Dictionary<String, String> LoadCareProviderHPRToDictionary(EPRtypes EPRsystem, String PatientID, String CareProviderID, String Argument, OleDbConnection connOleDb, OdbcConnection connOdbc)
        {
            
            DataSet EPRdataset = new DataSet();
            // A new DataSet is passed in, so adding the "CareProvider" table cannot collide with
            // an existing one. The date arguments are only placeholders for the call.
            EPRdataset = GetCareProviderData(EPRsystem, "", "", DateTime.Today, DateTime.Today, connOleDb, connOdbc, EPRdataset);
            Dictionary<String, String> CareProvider2HPR = new Dictionary<String, String>();

            foreach (DataRow row in EPRdataset.Tables["CareProvider"].Rows)
            {
                if (!(row["Signature"] == System.DBNull.Value))
                {
                    String CPID = row["Signature"].ToString().Trim();
                    if (!(row["HPR"] == System.DBNull.Value))
                    {
                        String HPR = row["HPR"].ToString().Trim();
                        // When signatures repeat, the first row in query order wins and later HPRs
                        // are ignored rather than throwing on a duplicate key.
                        if (!CareProvider2HPR.ContainsKey(CPID))
                            CareProvider2HPR.Add(CPID, HPR);
                    }
                }

                
            }

            return CareProvider2HPR;

        }
    }
}

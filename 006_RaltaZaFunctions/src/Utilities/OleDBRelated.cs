using System;
using System.Data;
using System.Data.OleDb;
using System.Data.Odbc;
using System.Windows.Forms;

namespace RaltaZa.Functions.Utilities
{	
    /// <summary>
    /// A collection of functions relating to Access/OleDB. Most of them throws exceptions if something goes wrong.
    /// </summary>
    public static class OleDBRelated
    {
        #region GetOleDbData(); highly recommended!
        /// <summary>
        /// This function retrieves a set of data from OleDB-compliant database and returns it in a DataTable. The user has to supply a syntactically and semantically correct, valid strSQL-string.
        /// </summary>
        /// <param name="strSQL">A valid SQL-string</param>
        /// <returns></returns>
        public static DataTable GetOleDbData(string strSQL, OleDbConnection connOleDb)
        {
            OleDbDataReader dr;
            OleDbCommand objSel = new OleDbCommand(strSQL, connOleDb);
            objSel.CommandTimeout = 300;
            DataTable dt = new DataTable();
            try
            {
                if (connOleDb.State == ConnectionState.Closed)
                    connOleDb.Open();
                dr = objSel.ExecuteReader(CommandBehavior.CloseConnection);
                dt.Load(dr);
                return dt;
            }
            catch (Exception E)
            {
                if (connOleDb.State != ConnectionState.Closed)
                    connOleDb.Close();
                throw E;
            }
            finally { }
        }
        #endregion
    }
}

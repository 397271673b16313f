/*
 * Runs one SQL command over ODBC and loads the full result into a new DataTable, opening the
 * connection first if it is closed.
 */
using System;
using System.Data;
using System.Data.Odbc;
using System.Windows.Forms;

namespace RaltaZa.Functions.Utilities
{
    public static class OdbcRelated
    {
        public static DataTable GetOdbcData(string strSQL, OdbcConnection connOdbc)
        {
            OdbcDataReader rdr;
            OdbcCommand cmd = new OdbcCommand(strSQL, connOdbc);
            // The command may run for up to 300 seconds.
            cmd.CommandTimeout = 300;

            try
            {
                if (connOdbc.State == System.Data.ConnectionState.Closed) connOdbc.Open();
                // CloseConnection closes the connection when the reader is closed.
                rdr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                DataTable dtResult = new DataTable();
                dtResult.Load(rdr);
                return dtResult;
            }
            catch (Exception ex)
            {
                String error = ex.ToString() + "\n\nFailed on execution of the following SQL command: " + strSQL;
                MessageBox.Show(error, "ODBC Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // Failures are not rethrown: after the message box, the caller gets null and must
                // check for it.
                return null;
            }
        }
    }
}

/*
 * Probes an OLE DB database file and runs SQL into DataTables, returning status enums rather than
 * throwing. Each method opens and closes its own connection, built from ConfigurationHelper, and
 * appends failures to a log file.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using EvlaVo.Utils;

namespace EvlaVo
{
    public class FenteVikConnectDB
    {
        public FenteVikConnectDB() { }

        public WEConnectionStatus TryOpenDBConnection(string DBFileName)
        {
            OleDbConnection con = GetDBConnection(DBFileName);
            // A missing file returns FileMissing before any open is attempted.
            if (!File.Exists(DBFileName))
                return WEConnectionStatus.wecsFileMissing;
            try
            {
                // Opening and then closing at once is only a probe; any failure is logged and
                // reported as InvalidDB.
                con.Open();
                con.Close();
                return WEConnectionStatus.wecsSuccess;
            }
            catch (Exception e)
            {
                LogError("Error TryOpenDBConnection: " + e.ToString());
                return WEConnectionStatus.wecsInvalidDB;
            }
        }

        public OleDbConnection GetDBConnection(string DBFileName)
        {
            return new OleDbConnection(ConfigurationHelper.GetConnectionString(DBFileName));
        }


        public WESQLStatus FillDataTable(OleDbConnection con, string SqlString, out DataTable returntable)
        {
            returntable = new DataTable();
            // The empty table assigned above is replaced by the one this overload creates.
            return FillDataTable(con, SqlString, null, out returntable);
        }
        public WESQLStatus FillDataTable(OleDbConnection con, string SqlString, OleDbParameter[] paramlist, out DataTable returntable)
        {
            returntable = new DataTable();

            try
            {
                // Pass a closed connection: opening one that is already open throws, and this
                // returns ConnectionFailed.
                con.Open();
            }
            catch (Exception e)
            {
                LogError("Error FillDataTable, opening DB: " + e.ToString());
                return WESQLStatus.wessConnectionFailed;
            } 

            try
            {
                OleDbCommand cmd = con.CreateCommand();
                cmd.CommandText = SqlString;

                if (paramlist != null)
                {
                    // Parameters are added in array order, and OLE DB binds them by position, not
                    // by name.
                    cmd.Parameters.AddRange(paramlist);
                }

                OleDbDataAdapter da = new OleDbDataAdapter(cmd);
                da.Fill(returntable);

                // Zero rows returns NoData, not Success; the finally block still closes the
                // connection.
                if (returntable.Rows.Count == 0)
                {
                    return WESQLStatus.wessNoData;
                }
                else
                {
                    return WESQLStatus.wessSuccess;
                }
            }
            catch (Exception e)
            {
                LogError("Error FillDataTable, running SQL: " + e.ToString());
                return WESQLStatus.wessSqlError;
            }
            finally
            {
                con.Close();
            }
            
        }
        private void LogError(string ErrorMsg)
        {
            // The relative file name resolves against the process's working directory.
            File.AppendAllText("DBConnectionLog.txt", ErrorMsg);
        }

    }
}

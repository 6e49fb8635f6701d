/*
 * Writes region codes into the working database by running the add-record stored procedure once
 * per DataTable row. One command is reused, and its parameter values are overwritten for each row.
 * A caller constructs it, calls OpenConnection, then Import, then Dispose. UpdateCompleted fires
 * after every row is written.
 */
using System.Data;
using System.Data.SqlClient;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace RegionalCodeLibrary.Database
{
    public class UpdateDatabase
    {
        public delegate void UpdateCompletedEventHandler(object sender, string msg);
        /// <summary>
        /// Backing delegate for UpdateCompleted; the synchronized accessors lock the instance, so
        /// concurrent subscribe and unsubscribe calls cannot lose a handler.
        /// </summary>
        private UpdateCompletedEventHandler UpdateCompletedEvent;

        public event UpdateCompletedEventHandler UpdateCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            add
            {
                UpdateCompletedEvent += value;
            }
            
            [MethodImpl(MethodImplOptions.Synchronized)]
            [DebuggerNonUserCode()]
            remove
            {
                UpdateCompletedEvent -= value;
            }
        }

        /// <summary>
        /// Built once by GetCommand and shared by every ImportRecord call, so imports on one
        /// instance must not run in parallel.
        /// </summary>
        private SqlCommand gCommand;

        public UpdateDatabase()
        {
            gCommand = GetCommand();
        }

        public void OpenConnection()
        {
            SqlConnection __conn = gCommand.Connection;
            // Opens only when not already open, so repeated calls do not throw.
            if (__conn.State != ConnectionState.Open)
                __conn.Open();
        }

        public void CloseConnection()
        {
            SqlConnection __conn = gCommand.Connection;
            if (__conn.State == ConnectionState.Open)
                __conn.Close();
        }

        /// <summary>
        /// Every row needs Code and Name columns, as ExcelQueryTable builds them, and lastdate goes
        /// into each record; no transaction wraps the loop, so a failing row leaves the earlier
        /// rows already written.
        /// </summary>
        public void Import(DataTable table, string lastdate)
        {
            foreach (DataRow __item in table.Rows)
            {
                string __code = __item["Code"].ToString();
                string __name = __item["Name"].ToString();
                ImportRecord(__code, __name, lastdate);
            }
        }

        private void ImportRecord(string code, string name, string lastdate)
        {
            gCommand.Parameters["@区划码"].Value = code;
            gCommand.Parameters["@名称"].Value = name;
            gCommand.Parameters["@起始日期"].Value = lastdate;
            gCommand.ExecuteNonQuery();

            // Copied to a local so that a handler removed after the null check is not invoked as
            // null.
            UpdateCompletedEventHandler __handler = UpdateCompletedEvent;
            if (__handler != null)
                __handler(null, string.Format("已处理 区划码:{0} 名称:{1}", code, name));
        }

        private SqlCommand GetCommand()
        {
            SqlCommand __command = new SqlCommand();
            __command.Connection = new SqlConnection(Constant.CONNECTIONSTRING);
            __command.CommandText = Constant.PROCEDURE_ADDRECORD;
            __command.CommandType = CommandType.StoredProcedure;
            __command.Parameters.Add("@区划码", SqlDbType.NChar, 6);
            __command.Parameters.Add("@名称", SqlDbType.NVarChar, 100);
            __command.Parameters.Add("@起始日期", SqlDbType.NChar, 8);
            return __command;
        }

        public void Dispose()
        {
            // Closes before disposing; afterwards gCommand is null, so any further call on this
            // instance throws.
            CloseConnection();
            gCommand.Connection.Dispose();
            gCommand.Dispose();
            gCommand = null;
        }
    }
}

using Microsoft.Data.SqlClient;
using System.Data;

namespace Starter.BLL
{
    /// <summary>
    /// One open connection, opened by the constructor (which throws when the server cannot be
    /// reached). Failing statements are caught and their message kept in LastOperationResult.
    /// </summary>
    public class Connection
    {
        private readonly SqlConnection connection;

        public string LastOperationResult { get; private set; } = "";

        public Connection(string connectionString)
        {
            connection = new SqlConnection(connectionString);
            connection.Open();
        }

        /// <summary>
        /// The first column of the first row as text; empty when there is none or on error.
        /// </summary>
        public string ExecuteScalarString(string q)
        {
            try
            {
                var value = new SqlCommand(q, connection).ExecuteScalar();
                return value == null || value == DBNull.Value ? string.Empty : value.ToString();
            }
            catch (Exception e)
            {
                LastOperationResult = e.Message;
                return string.Empty;
            }
        }

        public int ExecuteScalarInt(string q)
        {
            return ExecuteScalarString(q).ToInt();
        }

        /// <summary>
        /// Null on error.
        /// </summary>
        public DataTable ExecuteDataTable(string q)
        {
            try
            {
                var dt = new DataTable();
                new SqlDataAdapter(new SqlCommand(q, connection)).Fill(dt);
                return dt;
            }
            catch (Exception e)
            {
                LastOperationResult = e.Message;
                return null;
            }
        }

        /// <summary>
        /// True when the statement ran, whatever number of rows it touched.
        /// </summary>
        public bool ExecuteNonQuery(string q, params SqlParameter[] parameters)
        {
            try
            {
                var cmd = new SqlCommand(q, connection);
                cmd.Parameters.AddRange(parameters);
                cmd.ExecuteNonQuery();
                return true;
            }
            catch (Exception e)
            {
                LastOperationResult = e.Message;
                return false;
            }
        }

        public string GetCurrentDatabase()
        {
            return ExecuteScalarString("select db_name()");
        }

        public void ChangeDatabase(string databaseName)
        {
            connection.ChangeDatabase(databaseName);
        }

        /// <summary>
        /// The date of the last update (Configuration row 1336), 0 when none is stored.
        /// </summary>
        public int ReadTarikhAkharinUpdate()
        {
            return ExecuteScalarInt("select Value from Configuration where Dom_ID = 1336");
        }

        public bool WriteTarikhAkharinUpdate(int tarikh)
        {
            return ExecuteNonQuery(
                "update Configuration set Value = @value where Dom_ID = 1336; " +
                "insert into Configuration (Dom_ID, Value) select 1336, @value where not exists (select 1 from Configuration where Dom_ID = 1336)",
                new SqlParameter("@value", tarikh.ToString()));
        }
    }
}

/*
 * Wraps SQL Server and Windows service access. DatabaseBll runs ad hoc SQL against a connection
 * string. ExtensionMethods parse ints and Newtonsoft JSON without throwing. SystemEnvironmentBll
 * reads SQL Server instance names from the registry, lists databases through schema metadata, and
 * queries or starts a matching Windows service. Where a failure is caught, the caller gets false,
 * null, 0, an empty list or Stopped, and the instance classes keep the last exception message.
 */
using Microsoft.Data.SqlClient;
using Microsoft.Win32;
using System.Data;
using System.ServiceProcess;

namespace Starter.BLL
{
    public class DatabaseBll
    {
        /// <summary>
        /// The lookup runs through ExecuiteTable on its own connection made from the same string.
        /// sys.databases is server-wide, so that connection's current database does not matter. An
        /// exception from Open here is not caught.
        /// </summary>
        public bool ExsistDataBase(string connectionString, string dbName)
        {
            using (SqlConnection connection = new SqlConnection(connectionString))
            {
                connection.Open();
                connection.ChangeDatabase("master");
                // Quotes are doubled, so a name like O'Hare is sent as 'O''Hare'.
                string q = "SELECT name FROM sys.databases WHERE name = '" + (dbName ?? string.Empty).Replace("'", "''") + "' ";
                // Any row means the name exists; a failed query returns null from ExecuiteTable,
                // which counts as not found.
                return ExecuiteTable(connectionString, q)?.Rows.Count > 0;
            }
        }
        /// <summary>
        /// Returns true only when more than zero rows are affected. A statement that changes no
        /// rows, or DDL for which the count is -1, returns false even when it succeeds.
        /// </summary>
        public bool Execuite(string connectionString, string q)
        {
            SqlConnection connection = new SqlConnection(connectionString);
            SqlCommand cmd = new SqlCommand();
            cmd.Connection = connection;
            cmd.CommandText = q;
            try
            {
                connection.Open();
                bool b = cmd.ExecuteNonQuery()>0;
                connection.Close();
                return b;
            }
            catch (Exception e)
            {
                LastOperationResult = e.Message;
                connection.Close();
                return false;
            }
        }
        /// <summary>
        /// Fill opens the closed connection itself and closes it afterwards. A table with zero rows
        /// is a valid result; null means an exception was caught.
        /// </summary>
        public DataTable ExecuiteTable(string connectionString, string q)
        {
            SqlConnection connection = new SqlConnection(connectionString);
            try
            {
                SqlDataAdapter adp = new SqlDataAdapter(q, connection);
                DataTable dt = new DataTable();
                adp.Fill(dt);
                return dt;
            }
            catch (Exception e) { LastOperationResult = e.Message; return null; }

        }
        private string LastOperationResult = "";
    }

    public static class ExtensionMethods
    {
        /// <summary>
        /// Anything int.Parse rejects gives 0, such as a null receiver, "12.5" or a value beyond
        /// the int range. So a result of 0 cannot be told apart from a failure.
        /// </summary>
        public static int ToInt(this object str)
        {
            try { return int.Parse(str.ToString()); }
            catch (Exception) { return 0; }
        }
        public static object Deserialize(this string str)
        {
            try { return Newtonsoft.Json.JsonConvert.DeserializeObject(str); }
            catch (Exception) { return null; }

        }
        /// <summary>
        /// Expects a JSON array such as "[{...}]". A lone object or malformed text gives null,
        /// which callers must handle.
        /// </summary>
        public static List<T> Deserialize<T>(this string str)
        {
            try { return Newtonsoft.Json.JsonConvert.DeserializeObject<List<T>>(str); }
            catch (Exception) { return null; }
        }
    }
    public class SystemEnvironmentBll
    {
        public string LastOperationResult { get { return _lastOperationResult; } }
        public ServiceControllerStatus GetServiceStatus(string host, string nameInstance)
        {
            try
            {
                // Takes the first service on the host whose name contains nameInstance, ignoring
                // case. For example, "SQLEXPRESS" matches "MSSQL$SQLEXPRESS" and also any other
                // service containing that text. Refresh makes Status current before it is read.
                ServiceController sc = ServiceController.GetServices(host).FirstOrDefault(a => a.ServiceName.ToLower().Contains(nameInstance.ToLower()));
                if (sc != null)
                {
                    sc.Refresh();
                    return sc.Status;
                }
            }
            catch (Exception ex)
            {
                _lastOperationResult = ex.Message + (ex.InnerException != null ? (Environment.NewLine + ex.InnerException.Message) : string.Empty);
            }
            // Reached both when no service matches and on error: the service is not running.
            return ServiceControllerStatus.Stopped;
        }
        /// <summary>
        /// Returns true when a service matched and was either started or already in any other
        /// state, paused included. Returns false when nothing matched or a step threw.
        /// </summary>
        public bool StartSqlServices(string host, string nameInstance)
        {
            try
            {
                ServiceController sc = ServiceController.GetServices(host).FirstOrDefault(a => a.ServiceName.ToLower().Contains(nameInstance.ToLower()));
                if (sc != null)
                {
                    sc.Refresh();
                    // Only a stopped or stopping service is started; a service that is not running
                    // within 30 seconds throws a TimeoutException, caught below.
                    if (sc.Status.Equals(ServiceControllerStatus.Stopped) | sc.Status.Equals(ServiceControllerStatus.StopPending))
                    {
                        sc.Start();
                        sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30));
                    }
                    return true;
                }
            }
            catch (Exception ex)
            {
                _lastOperationResult = ex.Message + (ex.InnerException != null ? Environment.NewLine + ex.InnerException.Message : "");
            }
            return false;
        }
        public string GetWindowsDirectory()
        {
            // Gives only the drive letter: "C:\Windows" gives "C".
            return Environment.GetEnvironmentVariable("SystemRoot").Substring(0, 1);
        }
        public string[] GetAllNameInstance()
        {
            RegistryKey localKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server");
            if (localKey == null) return null;
            // GetValue gives null when InstalledInstances is missing, so null means either no key
            // or no value.
            using (localKey) return (string[])localKey.GetValue("InstalledInstances");
        }
        /// <summary>
        /// Exact match ignoring case: "sqlexpress" matches "SQLEXPRESS" but not "MSSQL$SQLEXPRESS".
        /// </summary>
        public bool ExsistSqlServer(string nameInstance)
        {
            var list = GetNameIstance();
            if (list != null)
                foreach (var item in list)
                    if (item.ToLower() == nameInstance.ToLower()) return true;
            return false;
        }
        public List<string> GetNameIstance()
        {
            try
            {
                var instances = new List<string>();
                RegistryKey localKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server");
                if (localKey == null) return new List<string>();
                var instanceNames = (string[])localKey.GetValue("InstalledInstances");
                localKey.Close();
                // When InstalledInstances is missing, instanceNames is null and this foreach
                // throws; the catch turns that into an empty list.
                foreach (var item in instanceNames)
                    instances.Add(item);
                return instances;
            }
            catch (Exception ex)
            {
                _lastOperationResult = ex.Message;
                return new List<string>();
            }

        }

        /// <summary>
        /// Returns null, not an empty list, both for no rows and for any exception, which is
        /// swallowed without storing a message.
        /// </summary>
        public static List<string> GetAllDataBases(string connectionString)
        {
            try
            {
                using (var connection = new SqlConnection(connectionString))
                {
                    connection.Open();
                    var data = connection.GetSchema("Databases");
                    connection.Close();
                    if (data == null || data.Rows.Count < 1)
                        return null;
                    List<string> dbList = new List<string>();
                    foreach (DataRow r in data.Rows)
                        dbList.Add(r["database_name"].ToString());
                    return dbList;
                }
            }
            catch { return null; }
        }
        private string _lastOperationResult = "";
    }
}

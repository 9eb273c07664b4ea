/*
 * Starts tds_server.py under python3 on a free local port with a new data folder, as an xUnit
 * class fixture, so each test class gets one server that Dispose kills. The assembly attribute
 * runs tests one at a time, so one test's keystrokes and current-directory changes cannot reach
 * another. CreateDatabase and Run open a new connection for each statement.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using Microsoft.Data.SqlClient;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Starter.Tests
{
    /// <summary>
    /// Starts the SQL Server stand-in (stubs/sqlserver) on a free port over a fresh data folder.
    /// </summary>
    public sealed class SqlServer : IDisposable
    {
        private readonly Process server;
        public readonly int Port;
        public static readonly string Root = FindRoot();

        public SqlServer()
        {
            // Binding to port 0 makes the system pick a free port. The listener is stopped again
            // so the script can bind it.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            Port = ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            server = Process.Start(new ProcessStartInfo("python3",
                $"\"{Path.Combine(Root, "stubs", "sqlserver", "tds_server.py")}\" --port {Port} --data \"{Tools.NewFolder()}\"")
            { UseShellExecute = false });
            // Polls for a TCP connection every 100 ms for about ten seconds before giving up.
            for (var i = 0; i < 100; i++)
            {
                try { new TcpClient("127.0.0.1", Port).Close(); return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new InvalidOperationException("the SQL Server stand-in did not start");
        }

        public string ConnectionString(string database = "master")
        {
            return $"Data Source=127.0.0.1,{Port};Initial Catalog={database};User ID=sa;Password=stand-in;Encrypt=false";
        }

        /// <summary>
        /// Creates a database and runs the given schema file of src/Starter and statements in it.
        /// </summary>
        public string CreateDatabase(string name, string schema, params string[] statements)
        {
            // The name is put into the statement without quoting, so it must be a plain
            // identifier.
            Run("master", "create database " + name);
            Run(name, File.ReadAllText(Path.Combine(Root, "src", "Starter", "Sql", schema)));
            foreach (var statement in statements)
                Run(name, statement);
            return ConnectionString(name);
        }

        /// <summary>
        /// Returns the first column of the first row, or null when the statement yields no rows.
        /// </summary>
        public object Run(string database, string sql, params SqlParameter[] parameters)
        {
            using (var connection = new SqlConnection(ConnectionString(database)))
            {
                connection.Open();
                var command = new SqlCommand(sql, connection);
                command.Parameters.AddRange(parameters);
                return command.ExecuteScalar();
            }
        }

        /// <summary>
        /// Walks up from the test output folder until it finds a directory that contains stubs. The
        /// trailing separator is trimmed because GetDirectoryName of a path ending in one returns
        /// the same folder. If no ancestor has stubs, the walk reaches null and Path.Combine
        /// throws.
        /// </summary>
        private static string FindRoot()
        {
            var dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "stubs")))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            return dir;
        }

        public void Dispose()
        {
            // Kill throws InvalidOperationException when the process has already exited, so that
            // case is ignored.
            try { server.Kill(); } catch (InvalidOperationException) { }
        }
    }
}

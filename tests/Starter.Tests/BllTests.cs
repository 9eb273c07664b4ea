/*
 * Runs the BLL classes (DatabaseBll, SystemEnvironmentBll, Connection, Security and the string
 * extensions) against the database server started by the SqlServer fixture. Each test creates its
 * own database from src/Starter/Sql/Main.sql. Failure messages are read back to check that a
 * caught error was recorded.
 */
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Starter.BLL;
using Xunit;

namespace Starter.Tests
{
    public class BllTests : IClassFixture<SqlServer>
    {
        private readonly SqlServer server;

        public BllTests(SqlServer server)
        {
            this.server = server;
        }

        /// <summary>
        /// DatabaseBll keeps the last error in a non-public field, so the test reads it through
        /// reflection.
        /// </summary>
        private static string LastOperationResult(DatabaseBll bll)
        {
            return (string)typeof(DatabaseBll).GetField("LastOperationResult", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(bll);
        }

        [Fact]
        public void DatabaseBll_FindsDatabasesAndRunsStatements()
        {
            var cnn = server.CreateDatabase("Bll", "Main.sql");
            var bll = new DatabaseBll();

            Assert.True(bll.ExsistDataBase(cnn, "Bll"));
            // A name with an apostrophe must be reported as missing without the call failing.
            Assert.False(bll.ExsistDataBase(cnn, "O'Brien"));

            // Execuite returns false here even though the table is created, as the following
            // insert shows. A false result therefore means no rows were changed, which is why the
            // zero-row delete also returns false.
            Assert.False(bll.Execuite(cnn, "create table Note (ID int, Text nvarchar(50))"));
            Assert.True(bll.Execuite(cnn, "insert into Note values (1, N'one'); insert into Note values (2, N'two')"));
            Assert.False(bll.Execuite(cnn, "delete from Note where ID = 3"));

            var table = bll.ExecuiteTable(cnn, "select ID, Text from Note order by ID");
            Assert.Equal(new[] { "one", "two" }, table.Rows.Cast<System.Data.DataRow>().Select(r => (string)r["Text"]));
            Assert.Equal(2, (int)table.Rows[1]["ID"]);
        }

        [Fact]
        public void DatabaseBll_KeepsTheMessageOfAFailingQuery()
        {
            var cnn = server.ConnectionString();
            var bll = new DatabaseBll();

            // A failing query gives a null table, and its message, naming the missing table, is
            // kept.
            Assert.Null(bll.ExecuiteTable(cnn, "select * from Missing"));
            Assert.Contains("Missing", LastOperationResult(bll));
            Assert.False(bll.Execuite(cnn, "insert into Nowhere values (1)"));
            Assert.Contains("Nowhere", LastOperationResult(bll));
        }

        [Fact]
        public void SystemEnvironmentBll_ListsDatabasesAndNoLocalInstance()
        {
            server.CreateDatabase("Listed", "Main.sql");

            var names = SystemEnvironmentBll.GetAllDataBases(server.ConnectionString());
            Assert.Contains("master", names);
            Assert.Contains("Listed", names);
            // Port 1 with a two-second timeout cannot be reached, and GetAllDataBases returns null
            // instead of throwing.
            Assert.Null(SystemEnvironmentBll.GetAllDataBases("Data Source=127.0.0.1,1;Encrypt=false;Connect Timeout=2"));

            var environment = new SystemEnvironmentBll();
            // The test machine has no local SQL Server instance, so the instance list is empty and
            // the default instance is reported as missing.
            Assert.Empty(environment.GetNameIstance());
            Assert.False(environment.ExsistSqlServer("MSSQLSERVER"));
        }

        [Fact]
        public void Connection_StoresTheLastUpdateDateAndReportsFailures()
        {
            var connection = new Connection(server.CreateDatabase("Dates", "Main.sql"));

            Assert.Equal(0, connection.ReadTarikhAkharinUpdate());
            // The first write inserts row 1336 and the second only updates it, so exactly one row
            // remains, holding the later date.
            Assert.True(connection.WriteTarikhAkharinUpdate(14020115));
            Assert.True(connection.WriteTarikhAkharinUpdate(14030101));
            Assert.Equal(14030101, connection.ReadTarikhAkharinUpdate());
            Assert.Equal("1", connection.ExecuteScalarString("select count(*) from Configuration where Dom_ID = 1336"));

            Assert.False(connection.ExecuteNonQuery("update Missing set A = 1"));
            Assert.Contains("Missing", connection.LastOperationResult);
            // A query that finds no row yields an empty string rather than null.
            Assert.Equal("", connection.ExecuteScalarString("select Value from Configuration where Dom_ID = 1"));

            connection.ChangeDatabase("master");
            Assert.Equal("master", connection.GetCurrentDatabase());
        }

        [Fact]
        public void Security_DecryptsWhatItEncrypted()
        {
            const string cnn = "Data Source=127.0.0.1,1433;Initial Catalog=Main;User ID=sa;Password=p;Encrypt=false";
            var hash = Security.Encrypt(cnn);

            // The plain connection string must not show through in the encrypted text.
            Assert.DoesNotContain("Main", hash);
            Assert.Equal(cnn, Security.Decrypt(hash));
        }

        [Fact]
        public void ExtensionMethods_ParseLeniently()
        {
            Assert.Equal(12, "12".ToInt());
            // ToInt returns 0 for text that is not wholly numeric and for null.
            Assert.Equal(0, "12a".ToInt());
            Assert.Equal(0, ((object)null).ToInt());

            Assert.Null("{not json".Deserialize());
            Assert.NotNull("{\"a\":1}".Deserialize());

            Assert.Equal(new List<string> { "a", "b" }, "[\"a\",\"b\"]".Deserialize<string>());
            // A single JSON object, not an array, cannot fill a list, so the typed Deserialize
            // returns null.
            Assert.Null("{\"Type\":\"proc\"}".Deserialize<Models.DefaultProcFunctionView>());
        }
    }
}

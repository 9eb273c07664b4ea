/*
 * Runs the launcher (Starter.exe) and the update tool (Is2014.exe) as real processes under Mono,
 * and drives FrmMain's private methods through reflection. The HI.StartUp log written in a working
 * folder is the proof that the main program was started. RunGui and PressReturnUntil press Return
 * to dismiss the message boxes the programs show. Each test builds its own program folders and
 * databases through the SqlServer fixture.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using Barcode.BLL;
using Microsoft.Data.SqlClient;
using Newtonsoft.Json;
using Starter.BLL;
using Xunit;

namespace Starter.Tests
{
    public class LauncherAndUpdateToolTests : IClassFixture<SqlServer>
    {
        private readonly SqlServer server;

        public LauncherAndUpdateToolTests(SqlServer server)
        {
            this.server = server;
        }

        /// <summary>
        /// A version folder counts as runnable only with the main program in it. The copied
        /// HI.StartUp.X64.exe writes the log these tests wait for.
        /// </summary>
        private static string AddMainProgram(string folder)
        {
            Directory.CreateDirectory(folder);
            File.Copy(Tools.Built("HI.StartUp.X64.exe"), Path.Combine(folder, "HI.StartUp.X64.exe"));
            return folder;
        }

        /// <summary>
        /// Polls for up to 100 × 100 ms, then waits another 200 ms so the line being appended is
        /// complete. Returns null when no program wrote the log, which the failure tests use to
        /// prove nothing started.
        /// </summary>
        private static string WaitForLog(string work)
        {
            var log = Path.Combine(work, "HI.StartUp.log");
            for (var i = 0; i < 100 && !File.Exists(log); i++)
                Thread.Sleep(100);
            Thread.Sleep(200);
            return File.Exists(log) ? File.ReadAllText(log).Trim() : null;
        }

        /// <summary>
        /// Invokes a non-public instance method by name. An exception thrown inside arrives wrapped
        /// in a TargetInvocationException.
        /// </summary>
        private static object Call(object target, string name, params object[] args)
        {
            return target.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args);
        }

        private static FieldInfo Field(string name)
        {
            return typeof(FrmMain).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance);
        }

        [Fact]
        public void Starter_WithoutLicence_StartsTheNewestFolderAndExits()
        {
            var cnn = server.CreateDatabase("Shop", "Main.sql");
            var app = Tools.CopyPrograms();
            // Only CnnHash is set, so the launcher has to decrypt it to reach the database.
            File.WriteAllText(Path.Combine(app, "AppSetting.json"), JsonConvert.SerializeObject(new AppSetting { CnnHash = Security.Encrypt(cnn) }));
            // The empty folder 1401 is older, and 1403 holds the main program. The expected log
            // line shows that 1403 was started with the path of AppSetting.json as its only
            // argument.
            Directory.CreateDirectory(Path.Combine(app, "1401"));
            AddMainProgram(Path.Combine(app, "1403"));
            var work = Tools.NewFolder();

            // At least one press means the program was still running after the first four
            // one-second waits, so it showed at least one message box before ending.
            Assert.True(Tools.RunGui(Path.Combine(app, "Starter.exe"), work) >= 1);
            Assert.Equal("HI.StartUp ran: " + Path.Combine(app, "AppSetting.json"), WaitForLog(work));
        }

        [Theory]
        [InlineData("{ \"CnnHash\": ")]
        [InlineData("{ \"Cnn\": \"Data Source=127.0.0.1,1;User ID=sa;Password=p;Encrypt=false;Connect Timeout=2\" }")]
        public void Starter_WithBadSettingsOrNoServer_ShowsAMessageAndStartsNothing(string settings)
        {
            var app = Tools.CopyPrograms();
            File.WriteAllText(Path.Combine(app, "AppSetting.json"), settings);
            AddMainProgram(Path.Combine(app, "1403"));
            var work = Tools.NewFolder();

            Assert.True(Tools.RunGui(Path.Combine(app, "Starter.exe"), work) >= 1);
            Assert.Null(WaitForLog(work));
        }

        [Fact]
        public void FrmMain_BehindTheLicence_FindsTheNewestVersionAndStartsItsFolder()
        {
            // Configuration row 1315 names the versions database and row 1336 holds the last
            // update, 14020101. StoreVersions gets two VersionUpdate rows, and each item row
            // stores a two-byte image whose first byte is its ID.
            var cnn = server.CreateDatabase("Store", "Main.sql",
                "insert into Configuration values (1315, N'StoreVersions')",
                "insert into Configuration values (1336, N'14020101')");
            server.CreateDatabase("StoreVersions", "Version.sql",
                "insert into VersionUpdate (Tarikh) values (14020101)",
                "insert into VersionUpdate (Tarikh) values (14020215)");
            foreach (var item in new[] { 1, 2 })
                server.Run("StoreVersions", "insert into VersionUpdateItem (VU_ID, Img) values (@id, @img)",
                    new SqlParameter("@id", item), new SqlParameter("@img", new byte[] { (byte)item, 0x52 }));
            var basePath = Tools.NewFolder();
            Directory.CreateDirectory(Path.Combine(basePath, "14020101"));
            AddMainProgram(Path.Combine(basePath, "14020215"));
            var work = Tools.NewFolder();
            // WaitForLog looks in work, so the current directory is pointed there before the form
            // starts the main program.
            Environment.CurrentDirectory = work;

            using (var form = new FrmMain())
            {
                // The settings and connection are placed straight into the form's private fields
                // instead of being loaded from AppSetting.json.
                Field("basePath").SetValue(form, basePath);
                Field("app").SetValue(form, new AppSetting { Cnn = cnn });
                Field("bll").SetValue(form, new Connection(cnn));

                // The newest VersionUpdate row (14020215, ID 2) is chosen, and the connection is
                // back on Store afterwards. The image read is the one of item 2, and the newest
                // version folder is 14020215.
                Assert.True((bool)Call(form, "LoadLatestVersionData"));
                Assert.Equal(14020215, Field("tarikhNew").GetValue(form));
                Assert.Equal(2, Field("idNew").GetValue(form));
                Assert.Equal("Store", ((Connection)Field("bll").GetValue(form)).GetCurrentDatabase());
                Assert.Equal(14020101, Call(form, "ReadLastestDate"));
                Assert.Equal(new byte[] { 2, 0x52 }, Call(form, "LoadDataFromUpdateDb"));
                Assert.Equal(14020215, Call(form, "GetMaxUpdateInFolder"));

                // AutoUpdate shows message boxes that block, so it runs on a second thread while
                // Return is pressed. Starting updated at true proves the false comes from the call
                // itself. There is no 2014 folder yet, so the update fails.
                var updated = true;
                var missing = new Thread(() => updated = (bool)Call(form, "AutoUpdate"));
                missing.Start();
                Tools.PressReturnUntil(() => missing.Join(1000));
                Assert.False(updated);

                // The copied programs in basePath/2014 provide Is2014.exe, and the script dated
                // 1402-02-10 lands in the new version's QueryAdds folder.
                Directory.Move(Tools.CopyPrograms(), Path.Combine(basePath, "2014"));
                Directory.Move(WriteScripts("1402-02-10_added.txt", "create table Added (ID int)"), Path.Combine(basePath, "14020215", "QueryAdds"));
                var update = new Thread(() => Call(form, "AutoUpdate"));
                update.Start();
                Tools.PressReturnUntil(() => update.Join(1000));
                Assert.Equal("14020215", server.Run("Store", "select Value from Configuration where Dom_ID = 1336"));
                // count(*) succeeds only if the script created table Added, and row 1336 now holds
                // the new version's date.
                Assert.Equal(0, (int)server.Run("Store", "select count(*) from Added"));

                Call(form, "ExecHI", basePath + "\\" + 14020215);
            }
            Assert.StartsWith("HI.StartUp ran: ", WaitForLog(work));
        }

        /// <summary>
        /// Takes name/text pairs and writes each file as UTF-16 with a byte-order mark. An odd
        /// count throws IndexOutOfRangeException.
        /// </summary>
        private static string WriteScripts(params string[] nameAndText)
        {
            var folder = Tools.NewFolder();
            for (var i = 0; i < nameAndText.Length; i += 2)
                File.WriteAllText(Path.Combine(folder, nameAndText[i]), nameAndText[i + 1], Encoding.Unicode);
            return folder;
        }

        [Fact]
        public void UpdateTool_RunsTheNewerScriptsInDateOrderAndStoresTheDate()
        {
            var cnn = server.CreateDatabase("Books", "Main.sql",
                "insert into Configuration values (1336, N'14020115')",
                "create table Domain (ID int)",
                "create proc dbo.Existing as begin select 2 ID end");
            // The stored date is 14020115. The script 1402-01-10 is older and must be skipped,
            // while 1500-01-01 is newer and runs. The second script inserts into Log, which only
            // the first script creates, so the Log assertion proves date order over file order.
            // The bad script fails without stopping the rest.
            var folder = WriteScripts(
                "DefaultProcFunction.json", "[{\"Type\":\"proc\",\"Name\":\"Existing\"},{\"Type\":\"proc\",\"Name\":\"NewProc\"},{\"Type\":\"func\",\"Name\":\"NewFunc\"}]",
                "1500-01-01_Domains.txt", "insert into Domain (ID) values (1)",
                "1402-01-10_old.txt", "create table Old (ID int)",
                "1402-03-01_second.txt", "insert into Log (Name) values (N'second')",
                "1402-02-15_bad.txt", "insert into Missing values (1)",
                "1402-02-01_first.txt", "create table Log (Name nvarchar(50))");
            var app = Tools.CopyPrograms();

            // The arguments are the connection string, the script folder, the new date and 1336.
            Assert.True(Tools.RunGui(Path.Combine(app, "Is2014.exe"), Tools.NewFolder(), cnn, folder, "14020301", "1336") >= 1);

            Assert.Equal("14020301", server.Run("Books", "select Value from Configuration where Dom_ID = 1336"));
            Assert.Equal("second", server.Run("Books", "select Name from Log"));
            Assert.Equal(1, (int)server.Run("Books", "select count(*) from Domain"));
            Assert.Equal(0, (int)server.Run("Books", "select count(*) from sysobjects where name = 'Old'"));
            Assert.Equal("P", server.Run("Books", "select xtype from sysobjects where name = 'NewProc'"));
            Assert.Equal("FN", server.Run("Books", "select xtype from sysobjects where name = 'NewFunc'"));
            // The failing script's message is written to log_<script name> next to the executable.
            // The JSON list of procedures and functions creates NewProc and NewFunc but writes no
            // log.
            Assert.Contains("Missing", File.ReadAllText(Path.Combine(app, "log_1402-02-15_bad.txt")));
            Assert.False(File.Exists(Path.Combine(app, "log_DefaultProcFunction.json")));
        }

        [Theory]
        [InlineData(false, "scripts")]
        [InlineData(true, "")]
        [InlineData(true, "missing")]
        public void UpdateTool_RefusesAnEmptyConnectionOrFolder(bool withConnection, string folder)
        {
            // The database name includes the parameters, so each case gets its own database.
            var cnn = server.CreateDatabase("Refused" + withConnection + folder.Length, "Main.sql", "insert into Configuration values (1336, N'14020115')");
            var scripts = WriteScripts("1402-02-01_first.txt", "create table Log (Name nvarchar(50))");
            // The three cases are a valid folder with an empty connection string, an empty folder
            // path and a folder that does not exist. In each the stored date must stay 14020115.
            var path = folder == "scripts" ? scripts : folder == "" ? "" : Path.Combine(scripts, folder);

            Assert.True(Tools.RunGui(Tools.Built("Is2014.exe"), Tools.NewFolder(), withConnection ? cnn : "", path, "14020301", "1336") >= 1);

            Assert.Equal("14020115", server.Run("Refused" + withConnection + folder.Length, "select Value from Configuration where Dom_ID = 1336"));
        }
    }
}

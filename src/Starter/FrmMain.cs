/*
 * Acts as a borderless splash launcher: once the form is shown it loads settings and a licence,
 * connects to the database, finds the newest version recorded in a separate version database, and
 * then starts an executable from a numbered folder under the start-up path. If that version's
 * folder is missing, it writes the stored archive to disk, extracts it, runs an external update
 * tool when the recorded applied version is older, and then launches the new folder. LoadLicence
 * sets app and bll, and LoadLatestVersionData sets tarikhNew and idNew. UnRar,
 * LoadDataFromUpdateDb and AutoUpdate read those fields, so this call order must be kept.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Barcode.BLL;
using Newtonsoft.Json;
using Starter.BLL;


namespace Starter
{
    public partial class FrmMain : Form
    {
        /// <summary>
        /// Net6 serves two roles: ReadLastestDate uses it as the Configuration Dom_ID to read, and
        /// AutoUpdate passes it as the last argument to the update tool.
        /// </summary>
        enum VersionUpdate
        {
            Net6 = 1336  
        }


        /// <summary>
        /// Newest version date read from the version database. It doubles as the folder and archive
        /// name. It stays 0 when LoadLatestVersionData fails, and Shown treats that 0 as "no
        /// version data".
        /// </summary>
        private int tarikhNew = 0;
        /// <summary>
        /// ID of the VersionUpdateItem row whose Img column holds the archive. UnRar refuses to run
        /// while it is 0.
        /// </summary>
        private int idNew = 0;
        string basePath = "";
        string licencePath = "";
        string appSettingPath = "";
        string cnnPath = "";
        string licence = "";
        string rarSoftPath = "";
 
        public FrmMain()
        {
            InitializeComponent();

            basePath = Application.StartupPath;
            // Shown checks that this file exists before any extraction is attempted.
            rarSoftPath = Environment.GetEnvironmentVariable("SystemDrive") + "\\Program Files\\WinRAR\\unrar.exe";
            // This path is also handed to each launched executable as its only argument.
            appSettingPath = AppDomain.CurrentDomain.BaseDirectory + "AppSetting.json";
            licencePath = AppDomain.CurrentDomain.BaseDirectory + "licence.txt";
        } 

        Starter.BLL.Connection bll;
        AppSetting app;
        private void test()
        {
            Starter.BLL.Security.Encrypt(
                "Data Source = .\\MSALVAREN ; initial catalog = AlvaRen1; integrated security = true");
        }
        /// <summary>
        /// Returns false, after showing a message, when the settings file fails to parse, the
        /// connection cannot be made, or no licence text is found. When it returns true, both app
        /// and bll are set. The licence is only checked for being empty here, never for its
        /// content.
        /// </summary>
        bool LoadLicence()
        {
            string jsonText = "";


            if (File.Exists(appSettingPath))
            {
                try
                {
                    jsonText = File.ReadAllText(appSettingPath);
                    // If the file deserializes to null, the cnn.txt fallback below runs just as if
                    // the file were absent.
                    app = JsonConvert.DeserializeObject<AppSetting>(jsonText);
                }
                catch (Exception ex)
                {
                    MessageBox.Show("خطا در بارگذاری فایل تنظیمات" + Environment.NewLine + "AppSetting.json" + Environment.NewLine + ex.Message);
                    app = null;
                    return false;

                }

            }

            string cnn = "";

            if (app == null)
            {
                cnnPath = AppDomain.CurrentDomain.BaseDirectory + "cnn.txt";
                if (File.Exists(cnnPath))
                {
                    cnn = File.ReadAllText(cnnPath);

                }
                else
                {
                    try
                    {
                        // Falls back to the root of drive C. Any read failure clears both values,
                        // so the default connection string below is used.
                        cnnPath = "c:\\cnn.txt";
                        cnn = File.ReadAllText(cnnPath);

                    }
                    catch (Exception)
                    {
                        cnnPath = string.Empty;
                        cnn = string.Empty;
                    }
                }

                app = new AppSetting()
                {
                    Os = OperatingSystemType.Windows_8,
                    Platform = CpuPlatformTargetType.X_64
                };
                if (!string.IsNullOrEmpty(cnn))
                {
                    app.Cnn = cnn;

                }

            }

            // An encrypted CnnHash, when present, overrides any plain Cnn from the file or from
            // cnn.txt.
            if (!string.IsNullOrEmpty(app.CnnHash))
            {
                app.Cnn = Security.Decrypt(app.CnnHash);
            }

            if (string.IsNullOrEmpty(app.Cnn))
            {
                app.Cnn = "Data Source = .\\MSALVAREN ; initial catalog = AlvaRen1; integrated security = true";
            }

            try
            {
                bll = new Connection(app.Cnn);
            }
            catch (Exception ex)
            {
                MessageBox.Show("ارتباط با بانک اطلاعاتی برقرار نشد" + Environment.NewLine + ex.Message);
                return false;
            }

            // IsClient chooses the row: 1349 when true, otherwise 1348.
            licence = bll.ExecuteScalarString("select value from Configuration where dom_ID = " +
                                             (app.IsClient ? 1349 : 1348)
                                                );
            if (string.IsNullOrEmpty(licence))
            {
                // Used only when the database row is empty. Lookup order is licence.txt beside the
                // executable, then c:\licence.txt.
                if (File.Exists(licencePath))
                {
                    licence = File.ReadAllText(licencePath);

                }
                else
                {
                    try
                    {
                        licencePath = "c:\\licence.txt";
                        licence = File.ReadAllText(licencePath);

                    }
                    catch (Exception)
                    {
                        licencePath = string.Empty;
                        licence = string.Empty;
                        MessageBox.Show("فایل لایسنس نامعتبر است | یافت نشد");
                        // Even on licence failure it tries to launch the newest local folder. When
                        // no numeric folder exists, GetMaxUpdateInFolder gives 0, so the path
                        // becomes basePath\0 and normally does not exist.
                        string exePath = basePath + "\\" + GetMaxUpdateInFolder();
                        if (Directory.Exists(exePath))
                        {
                            ExecHI(exePath);
                        }

                        return false;
                    }
                }
            }
            return true;
        }
        /// <summary>
        /// Runs the whole start-up sequence. Every path ends in ApplictionExit, so the form lives
        /// only for the duration of this handler.
        /// </summary>
        private void FrmMain_Shown(object sender, EventArgs e)
        {
            if (!LoadLicence())
            {
                ApplictionExit();
                return;
            }

            bll = new Connection(app.Cnn);

            // The return value is ignored. On failure tarikhNew stays 0, and the next branch
            // launches the newest local folder instead.
            LoadLatestVersionData();

            if (tarikhNew <= 0)
            {
                LoadDefaultExe();
                ApplictionExit();

                return;
            }
            string exePath = "";
            var maxTar = GetMaxUpdateInFolder();
            // The larger number wins. For example, a local folder 14020601 against a database
            // value of 14020510 launches the local folder, with no extraction or update.
            if (maxTar > tarikhNew)
            {
                exePath = basePath + "\\" + maxTar;

            }
            else
            {
                exePath = basePath + "\\" + tarikhNew;
            }

            if (Directory.Exists(exePath))
            {
                ExecHI(exePath);
                ApplictionExit();

                return;
            }

            // Reached only when the folder for the database version is absent locally.
            if (!File.Exists(this.rarSoftPath))
            {
                MessageBox.Show(string.Format("برنامه {0} در سیستم شما نصب نشده است لطفا ابتدا برنامه {1} را نصب کنید تا نرم افزار بروزرسانی شود", "WinRAR", "WinRAR"));
                ApplictionExit();

                return;

            }
            if (!UnRar())
            {
                ApplictionExit();

                return;
            }


            var tarLast = ReadLastestDate();

            // The && short-circuits, so AutoUpdate runs only when the last applied version (0 if
            // unset) is older than tarikhNew.
            if (tarLast < tarikhNew && !AutoUpdate())
            {
                ApplictionExit();

                return;
            }
            ExecHI(basePath + "\\" + tarikhNew);
            ApplictionExit();

        }

        /// <summary>
        /// Scans only the immediate subfolders of basePath and returns the largest number parsed
        /// from a folder name, or 0 when there are no folders.
        /// </summary>
        int GetMaxUpdateInFolder()
        {
            var directories = Directory.GetDirectories(basePath);
            int tar = 0;
            foreach (var directory in directories)
            {
                string folderName = string.Empty;
                // Keeps only the last path segment, so C:\App\1402-05-10 becomes 1402-05-10.
                var folders = directory.Split(Path.DirectorySeparatorChar).ToList();
                if (folders.Any() && folders.Count > 1)
                {
                    folderName = folders[folders.Count - 1];
                }
                else
                {
                    folderName = directory;
                }
                // Example: "1402-05-10 Debug" is lowercased, then "debug", spaces and dashes are
                // removed, leaving "14020510" for ToInt.
                var num = folderName.ToLower().Replace("debug", "").Replace(" ", "").Replace("-","").ToInt();
                if (num > tar)
                {
                    tar = num;

                }


            }
            return tar;
        }

        /// <summary>
        /// Uses the same scan as GetMaxUpdateInFolder, but remembers the full path of the winning
        /// folder so it can launch it. When no name parses above 0, it shows a message and exits.
        /// </summary>
        void LoadDefaultExe()
        {
            var directories = Directory.GetDirectories(basePath);
            int tar = 0;
            string exePathOut = string.Empty;
            foreach (var directory in directories)
            {
                string folderName = string.Empty;
                var folders = directory.Split(Path.DirectorySeparatorChar).ToList();
                if (folders.Any() && folders.Count > 1)
                {
                    folderName = folders[folders.Count - 1];
                }
                else
                {
                    folderName = directory;
                }
                var num = folderName.ToLower().Replace("debug", "").Replace(" ", "").Replace("-", "").ToInt();
                if (num > tar)
                {
                    tar = num;

                    exePathOut = directory;
                }


            }
            if (tar <= 0)
            {
                MessageBox.Show("مسیر فایل ها در سیستم یافت نشد.");
                ApplictionExit();
                return;
            }
            ExecHI(exePathOut);
        }

        /// <summary>
        /// Switches the connection to the database named in Configuration row 1315, reads the
        /// latest VersionUpdate date with one of its item IDs, switches back, and only then sets
        /// tarikhNew and idNew.
        /// </summary>
        private bool LoadLatestVersionData()
        {
            string currentDb = bll.GetCurrentDatabase();
            string versionDb = bll.ExecuteScalarString("select Value from Configuration where Dom_ID = 1315");

            if (string.IsNullOrEmpty(versionDb))
            {
                MessageBox.Show("تنظیمات بانک اطلاعاتی ورژن ها، در سیستم ست نشده است");
                return false;
            }


            // The VersionUpdate tables are read from this database, so currentDb is saved first to
            // allow switching back.
            bll.ChangeDatabase(versionDb);

            string sql = "select count(*) from VersionUpdate";
            int cnt = bll.ExecuteScalarInt(sql);
            if (cnt <= 0)
                return false;

            // Every returned row shares the maximum Tarikh. Only the first row's item ID is used
            // below.
            sql = @"
select m.Tarikh, d.ID /*d.Img*/
from VersionUpdate m
	inner join VersionUpdateItem d on m.ID = d.VU_ID
where
	m.Tarikh = (select MAX(Tarikh) from VersionUpdate)
                ";
            var dt = bll.ExecuteDataTable(sql);

            if (dt == null || dt.Rows.Count == 0)
            {
                MessageBox.Show("ورژن نامعتبر است");
                return false;
            }


            bll.ChangeDatabase(currentDb);

            tarikhNew = dt.Rows[0]["Tarikh"].ToInt();
            idNew = dt.Rows[0]["ID"].ToInt();
            return true;
        }

        /// <summary>
        /// Follows the same database-switch pattern as LoadLatestVersionData, but fetches the Img
        /// bytes for idNew. It returns null, after a message, when the configuration, the version
        /// rows or the item is missing.
        /// </summary>
        private byte[] LoadDataFromUpdateDb()
        {
            string currentDb = bll.GetCurrentDatabase();
            string versionDb = bll.ExecuteScalarString("select Value from Configuration where Dom_ID = 1315");

            if (string.IsNullOrEmpty(versionDb))
            {
                MessageBox.Show("تنظیمات بانک اطلاعاتی ورژن ها، در سیستم ست نشده است");
                return null;
            }


            bll.ChangeDatabase(versionDb);

            string sql = "select count(*) from VersionUpdate";
            int cnt = bll.ExecuteScalarInt(sql);
            if (cnt <= 0)
            {
                MessageBox.Show("در بانک اطلاعاتی ورژن، اطلاعاتی وجود ندارد.");
                return null;
            }

            sql = "select Img from VersionUpdateItem where id = " + idNew;
            var dt = bll.ExecuteDataTable(sql);

            if (dt == null || dt.Rows.Count == 0)
            {
                MessageBox.Show("ورژن نامعتبر است");
                return null;
            }


            bll.ChangeDatabase(currentDb);


            // These raw bytes are what UnRar writes out as the .rar file.
            return (byte[])dt.Rows[0]["Img"];
        }

        /// <summary>
        /// Picks the update tool from the server's major version. "10.50…" gives 10, which selects
        /// 2008\Is2008.exe. "12.0…" or any other value selects 2014\Is2014.exe. It waits for the
        /// tool to finish and returns true whatever its exit code; only a failure to start returns
        /// false.
        /// </summary>
        bool AutoUpdate()
        {
            var updatePath = basePath + "\\" + tarikhNew + "\\QueryAdds";
            var version = bll.ExecuteScalarString("select left(cast(serverproperty('productversion') as varchar), 2)").ToInt();
            try
            {
                var prs = new Process();
                prs.StartInfo.FileName = Path.Combine(basePath, version == 10 ? "2008" : "2014", version == 10 ? "Is2008.exe" : "Is2014.exe");
                // Each argument is wrapped in quotes, so the connection string and paths
                // containing spaces pass intact. The arguments are the connection string, the new
                // folder's QueryAdds path, the version date and the Net6 value.
                prs.StartInfo.Arguments = string.Join(" ", new[] { app.Cnn, updatePath, tarikhNew.ToString(), ((int)VersionUpdate.Net6).ToString() }.Select(a => "\"" + a + "\""));

                prs.Start();
                prs.WaitForExit();
            }
            catch (Exception ex)
            {
                MessageBox.Show("خطایی در اجرای برنامه پیش آمده است" + Environment.NewLine + ex.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns the version last applied, stored under the Net6 Dom_ID. An empty or non-integer
        /// value gives 0, which makes Shown run AutoUpdate.
        /// </summary>
        private int ReadLastestDate()
        {
            var tarVal = bll.ExecuteScalarString("select Value from Configuration where Dom_ID = " + (int)VersionUpdate.Net6);
            int tar = 0;
            if (!string.IsNullOrEmpty(tarVal))
            {
                try
                {
                    tar = int.Parse(tarVal);
                }
                catch (Exception)
                {
                    tar = 0;
                }
            }

            return tar;
        }


        private void ApplictionExit()
        {
            Close();
            Application.Exit();
        }

        /// <summary>
        /// The initial "HI.StartUp.exe" is always replaced by the X64 or X86 name, chosen by OS
        /// bitness. A missing file or a start error only shows a message. The child is not waited
        /// on, so the launcher exits right after.
        /// </summary>
        private void ExecHI(string exePath)
        {
            try
            {
                string exeName = "HI.StartUp.exe";
                var prs = new Process();
                if (Environment.Is64BitOperatingSystem)
                {
                    exeName = "HI.StartUp.X64.exe";

                }
                else
                {
                    exeName = "HI.StartUp.X86.exe";
                }

                prs.StartInfo.FileName = exePath + "\\" + exeName;
                if (!File.Exists(prs.StartInfo.FileName))
                {
                    MessageBox.Show("فایل اجرایی وجود ندارد" + Environment.NewLine + prs.StartInfo.FileName);
                    return;
                }
                prs.StartInfo.Arguments = " \"" + appSettingPath + "\" ";
                prs.Start();

            }
            catch (Exception ex)
            {
                MessageBox.Show("خطایی در اجرای برنامه پیش آمده است" + Environment.NewLine + ex.Message + Environment.NewLine + "exePath=> " + exePath);
            }
        }

        /// <summary>
        /// Writes the archive as basePath\&lt;tarikhNew&gt;.rar and extracts it into basePath,
        /// which should create the &lt;tarikhNew&gt; folder that Shown then launches. Success means
        /// the extractor exited with code 0.
        /// </summary>
        bool UnRar()
        {

            if (tarikhNew <= 0 || idNew <= 0)
            {
                MessageBox.Show("در بانک اطلاعاتی ورژن، اطلاعاتی وجود ندارد.");
                return false;
            }


            var img = LoadDataFromUpdateDb();
            if (img == null || img.Length == 0)
                return false;

            var rarPath = basePath + "\\" + tarikhNew + ".rar";

            File.WriteAllBytes(rarPath, img);

            string destination = basePath;

            // The splash is hidden while the external extractor runs and shown again once it
            // exits.
            Hide();
            Process prs = new Process
            {
                StartInfo =
                {
                    FileName = this.rarSoftPath,
                    Arguments =
                            string.Format("x -s \"{0}\" *.* \"{1}\\\"",
                            rarPath, destination)
                }
            };
            prs.Start();
            prs.WaitForExit();

            Show();
            return prs.ExitCode == 0;
        }
    }
}

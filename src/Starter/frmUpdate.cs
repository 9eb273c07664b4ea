/*
 * Applies the SQL scripts in a folder to a database on a background thread, showing progress in a
 * log box and a progress bar. Load checks the connection string and folder, then starts
 * updateThread. That thread takes the value from con.ReadTarikhAkharinUpdate and creates missing
 * stubs listed in DefaultProcFunction.json. It then runs each script whose name sorts after that
 * value, in name order, with the Domains script first if present. Reports reach the UI thread
 * through Invoke. The final -1 report hands TarikhAkharinUpdateNew to WriteTarikhAkharinUpdate and
 * closes the form, and closing ends the whole process.
 */
using Microsoft.Data.SqlClient;
using Starter.BLL;
using Starter.Models;
using System.Diagnostics;
using System.Text;

namespace Starter
{
    public partial class frmUpdate : Form
    {
        private string ConnectionString = string.Empty;
        private string QueryPath = string.Empty;
        private int TarikhAkharinUpdateNew;
        public frmUpdate(string connectionString, string queryPath, int tarikhAkharinUpdateNew)
        {
            InitializeComponent();
            ConnectionString = connectionString;
            QueryPath = queryPath;
            TarikhAkharinUpdateNew = tarikhAkharinUpdateNew;
            // ControlBox off hides the title-bar buttons while the update runs.
            this.ControlBox = false;
        }

        Thread threadUpdate;
        delegate void delProgressChanged(int progress, string message);
        /// <summary>
        /// Runs on the UI thread through Invoke. A progress of -1 ends the update: the message is
        /// logged, then updateDone writes the new value and closes the form. The message "count"
        /// sets the bar maximum. Other calls raise Maximum when needed, so Value never exceeds it.
        /// </summary>
        void progressChanged(int progress, string message)
        {
            if (progress == -1)
            {
                this.txtLog.Text += message;
                moveCaret();
                updateDone();
                progressBar1.Value = 0;
            }
            else
            {
                if (message.Equals("count"))
                {
                    this.progressBar1.Maximum = progress;
                    this.txtLog.Text += progress + " File for executing...";
                    moveCaret();
                }
                else
                {
                    if (this.progressBar1.Maximum < progress)
                        this.progressBar1.Maximum = progress;
                    this.progressBar1.Value = progress;
                    this.txtLog.Text += message;
                    moveCaret();
                }
            }
        }
        /// <summary>
        /// بردن کرسر به آخر
        /// </summary>
        private void moveCaret()
        {
            // Appends the line break itself, then puts the caret on the last character and scrolls
            // to it.
            this.txtLog.Text += Environment.NewLine;
            this.txtLog.SelectionStart = this.txtLog.TextLength - 1;
            this.txtLog.SelectionLength = 0;
            this.txtLog.ScrollToCaret();
        }
        /// <summary>
        /// به روز کردن تاریخ نسخه بروز شده
        /// </summary>
        private void updateDone()
        {
            // Reached on the UI thread from the -1 report. Close here raises FormClosing, which
            // ends the process.
            Connection connection = new Connection(ConnectionString);
            if (connection.WriteTarikhAkharinUpdate(TarikhAkharinUpdateNew))
            {
                MessageBox.Show("آخرین آپدیت در بانک اطلاعاتی بروزرسانی شد");
            }
            else { MessageBox.Show(connection.LastOperationResult); }
            this.DialogResult = DialogResult.OK;
            this.Close();

        }
        private void updateThread()
        {
            #region variable
            delProgressChanged dpg = new delProgressChanged(progressChanged);
            Thread.Sleep(500);
            FileInfo fi;
            Connection con = new Connection(ConnectionString);
            string tarikhAkharinUpdate = con.ReadTarikhAkharinUpdate().ToString();
            this.Invoke(dpg, 0, "لطفا صبور باشيد...");

            // A value longer than five characters is reformatted to match the file-name dates, so
            // "14020315" becomes "1402-03-15". Shorter values are compared unchanged.
            if (tarikhAkharinUpdate.Length > 5)
            {
                tarikhAkharinUpdate = tarikhAkharinUpdate.Substring(0, 4) + "-"
                    + tarikhAkharinUpdate.Substring(4, 2) + "-" + tarikhAkharinUpdate.Substring(6);
            }
            #endregion
            // Directory.GetFiles returns full paths, never null; they are sorted by name, as
            // Windows' file system lists them, so the dated scripts run in date order.
            List<string> queries = Directory.GetFiles(QueryPath).OrderBy(q => q, StringComparer.OrdinalIgnoreCase).ToList();
            if (queries != null && queries.Any())
            {
                #region default proc , func
                // Contains is an exact, case-sensitive match against the full paths from GetFiles.
                // Removing the JSON file keeps it out of both the scripts and the count.
                string defaultProcFunctionPath = QueryPath + Path.DirectorySeparatorChar + "DefaultProcFunction.json";
                if (queries.Contains(defaultProcFunctionPath))
                    queries.Remove(defaultProcFunctionPath);
                // The count includes the Domains file, which is moved to the front later.
                this.Invoke(dpg, queries.Count, "count");
                Thread.Sleep(100);
                if (File.Exists(defaultProcFunctionPath))
                {
                    var listProcFunc = File.ReadAllText(defaultProcFunctionPath).Deserialize<DefaultProcFunctionView>();
                    if (listProcFunc == null) listProcFunc = new List<DefaultProcFunctionView>();
                    // For each listed name with a zero count in sysobjects, a stub is made before
                    // any script runs. Type "proc" gives a procedure returning one row with ID 1,
                    // "func" gives a function returning 1, and other types are skipped.
                    foreach (var item in listProcFunc)
                    {
                        var qeCheck = "SELECT COUNT(*) FROM sysobjects s WHERE s.name='" + item.Name?.Replace("'", "''") + "'";
                        if (con.ExecuteScalarInt(qeCheck) == 0)
                        {
                            if (item.Type.ToLower() == "proc")
                                con.ExecuteNonQuery("create proc dbo." + item.Name + " as begin select 1 ID end");
                            else if (item.Type.ToLower() == "func")
                                con.ExecuteNonQuery("create function dbo." + item.Name + "() returns int as begin return 1 end");
                        }
                    }
                }
                #endregion
                #region Domains
                // The Domains script comes first, once: it is taken out of the folder list before
                // it is put at the front. Like any script, it runs or is logged as old by its date.
                string domainsPath = QueryPath + Path.DirectorySeparatorChar + "1500-01-01_Domains.txt";
                if (File.Exists(domainsPath))
                {
                    queries.Remove(domainsPath);
                    queries.Insert(0, domainsPath);
                }
                #endregion
                bool b = true;
                // i counts every file, whether run or old, starting at 0. So the last of N files
                // reports N-1 against a maximum of N.
                int i = 0;
                foreach (string file in queries)
                {
                    string query = File.ReadAllText(file, Encoding.Unicode);
                    fi = new FileInfo(file);
                    // String.CompareTo compares the file name with the formatted date,
                    // culture-aware. With the date "1402-03-15", "1402-03-16_x.txt" runs and
                    // "1402-03-14_x.txt" is old. "1402-03-15_x.txt" also runs, because a longer
                    // name with the same prefix sorts after it.
                    if (fi.Name.CompareTo(tarikhAkharinUpdate) > 0)
                    {

                        #region update query
                        // A failed script is logged and the loop goes on to the next file; b only
                        // changes the report text.
                        b = con.ExecuteNonQuery(query);
                        this.Invoke(dpg, i++, (b ? " ok -> " : " fail -> ") + fi.Name);
                        if (!b)
                        {
                            LogError(fi.Name, con.LastOperationResult);
                        }
                        #endregion
                    }
                    else
                    {
                        this.Invoke(dpg, i++, "old -> " + fi.Name);
                    }
                    Thread.Sleep(50);
                }
            }
            // Sent even when the folder has no files, so the new value is still written.
            this.Invoke(dpg, -1, "آپديت انجام شد.");
        }



        #region Events
        private void frmUpdate_Load(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(ConnectionString))
            {
                MessageBox.Show("کانکشن بانک اطلاعاتی نامعتبر است");
                this.DialogResult = DialogResult.Cancel;
                this.Close();
                return;
            }
            if (string.IsNullOrEmpty(QueryPath))
            {
                MessageBox.Show("مسیر فایل های آپدیت وجود ندارد");
                this.DialogResult = DialogResult.Cancel;
                this.Close();
                return;
            }
            if (!Directory.Exists(QueryPath))
            {
                MessageBox.Show("پوشه فایل های آپدیت وجود ندارد");
                this.DialogResult = DialogResult.Cancel;
                this.Close();
                return;
            }
            threadUpdate = new Thread(updateThread);
            // A background thread does not keep the process alive on exit.
            threadUpdate.IsBackground = true;
            threadUpdate.Start();
        }
        /// <summary>
        /// Every close interrupts the worker, exits the application and kills the current process,
        /// including the close from updateDone. Exceptions here are ignored.
        /// </summary>
        private void frmUpdate_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                if (threadUpdate != null)
                    threadUpdate.Interrupt();
                Application.Exit();
                Process.GetCurrentProcess().Kill();
            }
            catch { }
        }
        #endregion

        #region LogError
        delegate void delWriteLog(string path, string log);
        /// <summary>
        /// Appends the error text to a file named log_ plus the script name in the startup folder,
        /// one file per script, with no separator between entries. The write runs on the UI thread
        /// and blocks the worker until it is done. Any write error is ignored.
        /// </summary>
        private void LogError(string fileName, string error)
        {
            try
            {
                delWriteLog dele = delegate (string pp, string s)
                {
                    try
                    {
                        using (StreamWriter sw = new StreamWriter(pp, true))
                        {
                            sw.Write(s);
                        }
                    }
                    catch (Exception) { }
                };
                string logPath = System.Windows.Forms.Application.StartupPath + "\\log_" + fileName;
                this.Invoke(dele, logPath, error);
            }
            catch (Exception) { }
        }
        #endregion
    }

}

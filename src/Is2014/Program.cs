using System;
using System.Windows.Forms;
using Starter.BLL;

namespace Starter
{
    /// <summary>
    /// The update tool that FrmMain.AutoUpdate starts with: connection string, query folder,
    /// new update date.
    /// </summary>
    static class UpdateProgram
    {
        [STAThread]
        static void Main(string[] args)
        {
            ApplicationConfiguration.Initialize();
            Application.Run(new frmUpdate(args[0], args[1], args[2].ToInt()));
        }
    }
}

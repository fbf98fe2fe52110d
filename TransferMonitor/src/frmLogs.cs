using System;
using System.IO;
using System.Windows.Forms;

namespace TransferMonitor
{
    /// <summary>
    /// Shows the services' log, TransferTessere.log in the working folder, opened so that a
    /// service can keep writing it.
    /// </summary>
    public partial class frmLogs : Form
    {
        public frmLogs()
        {
            InitializeComponent();

            string cFileLog = Path.Combine(Directory.GetCurrentDirectory(), "TransferTessere.log");
            this.Text = "Log " + cFileLog;
            if (File.Exists(cFileLog))
            {
                using (StreamReader oReader = new StreamReader(new FileStream(cFileLog, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                {
                    this.txtLog.Text = oReader.ReadToEnd();
                }
            }
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }
}

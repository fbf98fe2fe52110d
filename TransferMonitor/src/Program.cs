using System;
using System.Windows.Forms;

namespace TransferMonitor
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            // The message loop lasts until this form closes, and closing it ends the program.
            Application.Run(new frmMonitor());
        }
    }
}

using System;
using System.IO;
using System.Windows.Forms;

namespace TransferTessere
{
    /// <summary>
    /// Shows a service's .ini file and saves the edited text back to it; the services reload the
    /// file when it changes. Closing without saving changes nothing.
    /// </summary>
    public partial class frmConfig : Form
    {
        private string cFileConfig = "";

        public frmConfig(string cFileConfig)
        {
            InitializeComponent();

            this.cFileConfig = cFileConfig;
            this.Text = "Configurazione " + Path.GetFileName(cFileConfig);
            this.txtConfig.Text = File.ReadAllText(cFileConfig);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            File.WriteAllText(this.cFileConfig, this.txtConfig.Text);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }
    }
}

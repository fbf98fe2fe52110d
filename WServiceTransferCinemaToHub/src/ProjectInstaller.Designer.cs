namespace WServiceTransferCinemaToHub
{
    [System.ComponentModel.RunInstaller(true)]
    public class ProjectInstaller : System.Configuration.Install.Installer
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.ServiceProcess.ServiceProcessInstaller serviceProcessInstallerCinemaToHub;
        private System.ServiceProcess.ServiceInstaller serviceInstallerCinemaToHub;

        public ProjectInstaller()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.serviceProcessInstallerCinemaToHub = new System.ServiceProcess.ServiceProcessInstaller();
            this.serviceInstallerCinemaToHub = new System.ServiceProcess.ServiceInstaller();

            // 
            // serviceProcessInstallerCinemaToHub
            // 
            this.serviceProcessInstallerCinemaToHub.Account = System.ServiceProcess.ServiceAccount.LocalSystem;
            this.serviceProcessInstallerCinemaToHub.Password = null;
            this.serviceProcessInstallerCinemaToHub.Username = null;

            // 
            // serviceInstallerCinemaToHub
            // 
            this.serviceInstallerCinemaToHub.Description = "Trasnferomento Tessere da Cinema a Database Centrale";
            this.serviceInstallerCinemaToHub.DisplayName = "WServiceTransferCinemaToHub";
            this.serviceInstallerCinemaToHub.ServiceName = "WServiceTransferCinemaToHub";
            this.serviceInstallerCinemaToHub.StartType = System.ServiceProcess.ServiceStartMode.Automatic;

            this.Installers.AddRange(new System.Configuration.Install.Installer[] {
                this.serviceProcessInstallerCinemaToHub,
                this.serviceInstallerCinemaToHub});
        }
    }
}

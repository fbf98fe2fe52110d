/*
 * Registers the service with Windows at install time: the constructor calls InitializeComponent,
 * which sets the process to run as LocalSystem and the service to start automatically under the
 * name WServiceTransferHubToCinema.
 */
using System.Configuration.Install;
using System.ComponentModel;
using System.ServiceProcess;

namespace WServiceTransferHubToCinema
{
	[RunInstaller(true)]
	public class ProjectInstaller : System.Configuration.Install.Installer
	{
		private IContainer components;
		private ServiceProcessInstaller serviceProcessInstallerHubToCinema;
		private ServiceInstaller serviceInstallerHubToCinema;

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
			this.serviceProcessInstallerHubToCinema = new ServiceProcessInstaller();
			this.serviceInstallerHubToCinema = new ServiceInstaller();
			// 
			// serviceProcessInstallerHubToCinema
			// 
			this.serviceProcessInstallerHubToCinema.Account = ServiceAccount.LocalSystem;
			this.serviceProcessInstallerHubToCinema.Password = null;
			this.serviceProcessInstallerHubToCinema.Username = null;
			// 
			// serviceInstallerHubToCinema
			// 
			this.serviceInstallerHubToCinema.Description = "Trasferimento Tessere da Hub verso i Cinema";
			this.serviceInstallerHubToCinema.DisplayName = "WServiceTransferHubToCinema";
			this.serviceInstallerHubToCinema.ServiceName = "WServiceTransferHubToCinema";
			this.serviceInstallerHubToCinema.StartType = ServiceStartMode.Automatic;
			// 
			// ProjectInstaller
			// 
			this.Installers.AddRange(new System.Configuration.Install.Installer[] {
			this.serviceProcessInstallerHubToCinema,
			this.serviceInstallerHubToCinema});
		}

		public ProjectInstaller()
		{
			InitializeComponent();
		}
	}
}

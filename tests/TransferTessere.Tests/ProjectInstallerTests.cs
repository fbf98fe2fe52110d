/*
 * Checks each service's ProjectInstaller. Each one must carry RunInstaller(true) and hold one
 * ServiceInstaller. That installer's service name must equal the installer's namespace, start
 * automatically and run under LocalSystem.
 */
using System.Configuration.Install;
using System.Linq;
using System.ServiceProcess;
using Xunit;

namespace TransferTessere.Tests
{
    /// <summary>
    /// The installers register each service, automatic, under the name the monitor looks for.
    /// </summary>
    public class ProjectInstallerTests
    {
        [Fact]
        public void TheInstallersRegisterBothServicesUnderTheMonitorsNames()
        {
            foreach (Installer installer in new Installer[] { new WServiceTransferCinemaToHub.ProjectInstaller(), new WServiceTransferHubToCinema.ProjectInstaller() })
            {
                Assert.True(installer.GetType().GetCustomAttributes(typeof(System.ComponentModel.RunInstallerAttribute), false).Cast<System.ComponentModel.RunInstallerAttribute>().Single().RunInstaller);
                ServiceInstaller service = installer.Installers.OfType<ServiceInstaller>().Single();
                // The namespace also serves as the service name, so renaming either one breaks
                // this check.
                Assert.Equal(installer.GetType().Namespace, service.ServiceName);
                Assert.Equal(ServiceStartMode.Automatic, service.StartType);
                Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType<ServiceProcessInstaller>().Single().Account);
            }
        }
    }
}

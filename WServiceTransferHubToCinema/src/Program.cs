using System.ServiceProcess;

namespace WServiceTransferHubToCinema
{
    static class Program
    {
        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        static void Main()
        {
            ServiceBase[] ServicesToRun = new ServiceBase[] 
			{ 
				new WServiceTransferHubToCinema() 
			};
            // Blocks until the service stops; works only when launched by the service control
            // manager.
            ServiceBase.Run(ServicesToRun);
        }
    }
}

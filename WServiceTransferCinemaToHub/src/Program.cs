/*
 * Main hands a one-element ServiceBase array holding the transfer service to ServiceBase.Run,
 * which blocks while the service control manager runs it.
 */
using System.ServiceProcess;
using System.Configuration.Install;

namespace WServiceTransferCinemaToHub
{
    static class Program
    {
        /// <summary>
        /// Punto di ingresso principale dell'applicazione.
        /// </summary>
        static void Main()
        {
            ServiceBase[] ServicesToRun;
            ServicesToRun = new ServiceBase[] 
			{ 
				new WServiceTransferCinemaToHub()
			};
            ServiceBase.Run(ServicesToRun);
        }
    }
}

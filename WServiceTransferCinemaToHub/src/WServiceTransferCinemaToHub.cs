/*
 * A Windows service that runs a single Export of a clsTransferCinemaToHub object about two seconds
 * after each start. The timer callback runs on a thread-pool thread and stops the timer before
 * exporting, so there is one export per start. The constructor moves the working directory to the
 * executable's folder before any start. OnStop asks running work to stop and waits for it, but
 * only for a limited time. Session, power and custom-command events are only logged and then
 * passed to the base class.
 */
using System;
using System.ComponentModel;
using System.ServiceProcess;
using TransferTessere;

namespace WServiceTransferCinemaToHub
{
    public class WServiceTransferCinemaToHub : ServiceBase
    {
        private clsTransferCinemaToHub oTexCinemaToHub;
        private System.Timers.Timer TimerStart;

        private void TimerStart_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Stopping the timer before Export keeps the 2000 ms timer from firing again while the
            // export is still running.
            TimerStart.Stop();
            oTexCinemaToHub.Export();
        }

        public WServiceTransferCinemaToHub()
        {
            InitializeComponent();

            oTexCinemaToHub = new clsTransferCinemaToHub();

            // The 2000 ms delay lets OnStart return to the service control manager before the
            // export begins.
            TimerStart = new System.Timers.Timer(2000);
            TimerStart.Elapsed += new System.Timers.ElapsedEventHandler(TimerStart_Elapsed);

            clsLogger.Debug("WServiceTransferCinemaToHub Costruttore");


            try
            {
                clsLogger.Debug("WServiceTransferCinemaToHub Costruttore Cartella attuale " + System.IO.Directory.GetCurrentDirectory() + " recupero cartella applicazione:");

                // Removing the module file name from the full path leaves the folder with its
                // trailing separator, e.g. C:\Svc\X.exe minus "X.exe" gives C:\Svc\.
                string cPath = System.Reflection.Assembly.GetEntryAssembly().Location.Replace(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.Name, "");

                clsLogger.Debug("WServiceTransferCinemaToHub Costruttore cPath = " + cPath);

                // Setting the working directory makes relative paths resolve against the
                // executable's folder.
                System.IO.Directory.SetCurrentDirectory(cPath);

                clsLogger.Debug("WServiceTransferCinemaToHub Costruttore Verifica Cartella attuale " + System.IO.Directory.GetCurrentDirectory());
            }
            catch (Exception exCostruttoreChangeDir)
            {
                // A failure here is only logged, and construction goes on with the previous
                // working directory.
                clsLogger.Warn("WServiceTransferCinemaToHub Costruttore exCostruttoreChangeDir", exCostruttoreChangeDir);
            }

            //Abilitare funzioni
            this.CanPauseAndContinue = false;
            this.CanStop = true;
            this.CanShutdown = true;


        }


        protected override void OnStart(string[] args)
        {
            base.OnStart(args);

            clsLogger.Debug("WServiceTransferCinemaToHub OnStart");

            clsLogger.SendMail("START", null, EnumTypeLog.LogInfo, "");

            TimerStart.Start();

        }

        protected override void OnStop()
        {
            clsLogger.Debug("WServiceTransferCinemaToHub OnStop");

            clsLogger.SendMail("STOP", null, EnumTypeLog.LogInfo, "");

            // An export that has not begun yet is not begun any more; OnStart starts the timer again.
            TimerStart.Stop();

            // Working is read first, so RequestToStop is called only when an export is running.
            if (oTexCinemaToHub.Working) { oTexCinemaToHub.RequestToStop(); }

            DateTime LocalNow = DateTime.Now;

            // This polls once per second for at most 120 seconds. An export that ends after 5 s
            // ends the wait at about 5–6 s. An export still working at 120 s does not hold up
            // base.OnStop.
            while (oTexCinemaToHub.Working && (DateTime.Now - LocalNow).TotalSeconds < 120)
            {
                System.Threading.Thread.Sleep(1000);
            }

            base.OnStop();
        }

        protected override void OnShutdown()
        {
            clsLogger.Debug("WServiceTransferCinemaToHub OnShutDown");

            // Unlike OnStop, this only requests the stop and does not wait for the export to
            // finish.
            if (oTexCinemaToHub.Working) { oTexCinemaToHub.RequestToStop(); }

            base.OnShutdown();
        }

        protected override void OnSessionChange(SessionChangeDescription changeDescription)
        {
            clsLogger.Debug("WServiceTransferCinemaToHub OnSessionChanged changeDescription = " + changeDescription.ToString());

            base.OnSessionChange(changeDescription);
        }

        protected override bool OnPowerEvent(PowerBroadcastStatus powerStatus)
        {
            clsLogger.Debug("WServiceTransferCinemaToHub OnPowerEvent powerStatus = " + powerStatus.ToString());

            return base.OnPowerEvent(powerStatus);
        }

        protected override void OnCustomCommand(int command)
        {
            clsLogger.Debug("WServiceTransferCinemaToHub OnCustomCommand command = " + command.ToString());

            base.OnCustomCommand(command);
        }

        #region Codice generato da Progettazione componenti

        /// <summary> 
        /// Variabile di progettazione necessaria.
        /// </summary>
        private IContainer components = null;

        /// <summary> 
        /// Pulire le risorse in uso.
        /// </summary>
        /// <param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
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
            components = new System.ComponentModel.Container();

            // 
            // WServiceTransferCinemaToHub
            // 
            this.ServiceName = "Service1";

        }
        #endregion

    }
}

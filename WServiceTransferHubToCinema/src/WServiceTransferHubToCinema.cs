/*
 * Runs the hub-to-cinema export as a Windows service. The constructor creates the exporter and a
 * 2-second timer, and moves the working directory to the executable's folder. OnStart sends a
 * notice and starts the timer, whose handler stops it and calls ExportCinemas once. OnStop and
 * OnShutdown ask a running export to stop, then block, checking every second, until it no longer
 * reports Working.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.ServiceProcess;
using System.Reflection;
using System.Threading;
using System.IO;
using System.Timers;
using TransferTessere;

namespace WServiceTransferHubToCinema
{
	public class WServiceTransferHubToCinema : ServiceBase
	{
		private IContainer components;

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
			components = new Container();
			this.ServiceName = "Service1";
		}

		private clsTransferHubToCinemas oTexHubToCinemas;

		private System.Timers.Timer TimerStart;

		public WServiceTransferHubToCinema()
		{
			InitializeComponent();
			oTexHubToCinemas = new clsTransferHubToCinemas();
			// The first tick comes 2000 ms after OnStart, and the handler stops the timer, so each
			// start runs one export rather than one every two seconds.
			TimerStart = new System.Timers.Timer(2000);
			TimerStart.Elapsed += new System.Timers.ElapsedEventHandler(TimerStart_Elapsed);

			clsLogger.Debug("WServiceTransferHubToCinema Costruttore");
			try
			{
				clsLogger.Debug("WServiceTransferHubToCinema Costruttore Cartella attuale " + Directory.GetCurrentDirectory() + " recupero cartella applicazione:");
				System.Reflection.Assembly oEntryAssembly = Assembly.GetEntryAssembly();
				// Removes the module file name from the assembly path and keeps its folder. For
				// example, C:\Svc\App.exe becomes C:\Svc\.
				string cPath = oEntryAssembly.Location.Replace(oEntryAssembly.ManifestModule.Name, "");
				clsLogger.Debug("WServiceTransferHubToCinema Costruttore cPath = " + cPath);
				// This makes relative paths used later resolve against the executable's folder
				// instead of the directory the service was started in.
				Directory.SetCurrentDirectory(cPath);
				clsLogger.Debug("WServiceTransferHubToCinema Costruttore Verifica Cartella attuale " + Directory.GetCurrentDirectory());
			}
			catch(Exception exCostruttoreChangeDir)
			{
				// A failure here is only logged, so the service continues with the original
				// working directory.
				clsLogger.Warn("WServiceTransferHubToCinema Costruttore exCostruttoreChangeDir", exCostruttoreChangeDir);
			}

			this.CanPauseAndContinue = false;
			this.CanStop = true;
			this.CanShutdown = true;
		}

		private void TimerStart_Elapsed(object sender, ElapsedEventArgs e)
		{
			// The timer is stopped before the export, which may take long, so later ticks do not
			// start a second run alongside it.
			this.TimerStart.Stop();
			try
			{
				oTexHubToCinemas.ExportCinemas();
			}
			catch(Exception oEx)
			{
				// The exception is logged and the timer stays stopped, so no export runs again
				// until the next OnStart.
				clsLogger.Error("Timer EXCEPTION:", oEx);
			}
		}

		protected override void OnStart(string[] args)
		{
			base.OnStart(args);
			clsLogger.Debug("WServiceTransferHubToCinema OnStart");
			clsLogger.SendMail("START", null, EnumTypeLog.NotifyMail);
			this.TimerStart.Start();
		}

		protected override void OnStop()
		{
			clsLogger.Debug("WServiceTransferHubToCinema OnStop");
			clsLogger.SendMail("STOP", null, EnumTypeLog.NotifyMail);
			// An export that has not begun yet is not begun any more; OnStart starts the timer again.
			this.TimerStart.Stop();
			if (oTexHubToCinemas.Working)
			{
				oTexHubToCinemas.AskToStop();
			}

			// There is no timeout: OnStop returns only once the exporter stops reporting Working.
			while (oTexHubToCinemas.Working)
			{
				System.Threading.Thread.Sleep(1000);
			}

			base.OnStop();
		}

		protected override void OnShutdown()
		{
			clsLogger.Debug("WServiceTransferHubToCinema OnShutDown");
			if (oTexHubToCinemas.Working)
			{
				oTexHubToCinemas.AskToStop();
			}

			// Shutdown waits the same way, checking once per second, so a long export delays the
			// shutdown.
			while (oTexHubToCinemas.Working)
			{
				Thread.Sleep(1000);
			}

			base.OnShutdown();
		}

		protected override void OnSessionChange(SessionChangeDescription changeDescription)
		{
			clsLogger.Debug(String.Format("WServiceTransferHubToCinema OnSessionChanged changeDescription = {0}", changeDescription.ToString()));

			base.OnSessionChange(changeDescription);
		}

		protected override bool OnPowerEvent(PowerBroadcastStatus powerStatus)
		{
			clsLogger.Debug(String.Format("WServiceTransferHubToCinema OnPowerEvent powerStatus = {0}", powerStatus.ToString()));
			return base.OnPowerEvent(powerStatus);
		}

		/// <summary>
		/// This override and the session and power overrides above only log the event before
		/// passing it to the base class.
		/// </summary>
		protected override void OnCustomCommand(int command)
		{
			clsLogger.Debug(String.Format("WServiceTransferHubToCinema OnCustomCommand command = {0}", command.ToString()));
			base.OnCustomCommand(command);
		}
	}
}

/*
 * Drives the monitor form, frmMonitor, in-process against running services. Open creates a
 * ServiceHost, switches the working folder to the service's folder, shows the form, and pumps
 * messages until the title changes from its default, showing the form has worked out its side.
 * Controls are found by name. Dialogs are answered from a timer on the UI loop, and the counter
 * label is clicked through reflection. Dispose closes the form, restores the working folder and
 * disposes the host. The counter tests seed pending rows at the cinemas and on the hub, then read
 * the statistics grid.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using TransferMonitor;
using Xunit;

namespace TransferTessere.Tests
{
    /// <summary>
    /// The monitor's window, opened in a service's folder as its working folder (the README's start
    /// line); the display needs a window manager, so that the window is activated.
    /// </summary>
    public class MonitorTests : IDisposable
    {
        /// <summary>
        /// The working folder is process-wide state, so it is saved here and restored in Dispose.
        /// </summary>
        readonly string cOldFolder = Directory.GetCurrentDirectory();
        ServiceHost oService;
        frmMonitor oMonitor;

        public void Dispose()
        {
            // The first test disposes the form itself, so the check keeps Dispose from running on
            // it twice.
            if (oMonitor != null && !oMonitor.IsDisposed) oMonitor.Dispose();
            Directory.SetCurrentDirectory(cOldFolder);
            if (oService != null) oService.Dispose();
        }

        static bool Pump(Func<bool> condition, int seconds = 30)
        {
            // Without DoEvents, the form's events and timers would not run on this thread during
            // the wait, so the condition could never change.
            return Db.WaitFor(() => { Application.DoEvents(); return condition(); }, seconds);
        }

        static T Control<T>(Form form, string name) where T : Control
        {
            // Find searches nested controls too. The index throws if no control has that name.
            return (T)form.Controls.Find(name, true)[0];
        }

        void Open(string part, string name)
        {
            oService = new ServiceHost(part, name);
            Directory.SetCurrentDirectory(oService.Folder);
            oMonitor = new frmMonitor();
            oMonitor.Show();
            // The title moving away from "Monitor trasferimento Tessere" is the sign that the form
            // has loaded.
            Assert.True(Pump(() => oMonitor.Text != "Monitor trasferimento Tessere"));
        }

        Button StartStop
        {
            get { return Control<Button>(oMonitor, "btnStartStop"); }
        }

        /// <summary>Answers the next dialog of type T that opens, on the dialog's own loop.</summary>
        static void OnDialog<T>(Action<T> answer) where T : Form
        {
            // A Windows Forms timer ticks on the UI thread, so it also fires inside a modal
            // dialog's loop. That is how answer can run while the click that opened the dialog has
            // not yet returned.
            var timer = new Timer { Interval = 100 };
            timer.Tick += (s, e) =>
            {
                T dialog = Application.OpenForms.OfType<T>().FirstOrDefault();
                if (dialog != null && dialog.Visible)
                {
                    // The timer is stopped before answering, so each call answers one dialog only
                    // once.
                    timer.Stop();
                    answer(dialog);
                }
            };
            timer.Start();
        }

        string[] Row(string idcinema, string tipo)
        {
            DataGridView grid = Control<DataGridView>(oMonitor, "dgvStatistics");
            // Columns 0 and 2 identify the row by cinema id and tipo; columns 3 and 4 are
            // returned. Single fails if the pair is missing or repeated.
            return grid.Rows.Cast<DataGridViewRow>()
                .Where(r => r.Cells[0].Value.ToString() == idcinema && r.Cells[2].Value.ToString() == tipo)
                .Select(r => new[] { r.Cells[3].Value.ToString(), r.Cells[4].Value.ToString() }).Single();
        }

        void ClickCounter()
        {
            Label counter = Control<Label>(oMonitor, "lblCounter");
            // OnClick is protected, so it is invoked through reflection to raise Click as a user
            // would. The label is disabled while counting, and the test waits for it to be enabled
            // again.
            typeof(Control).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(counter, new object[] { EventArgs.Empty });
            Assert.False(counter.Enabled);
            Assert.True(Pump(() => counter.Enabled));
        }

        static void PendingAtCinema1()
        {
            // Cinema 1 gets three cards with stato 1, one with stato 0, and one balance row: five
            // rows in all.
            Db.Exec("CINEMA1", "delete from rs_smart_tessere", "delete from rs_tessere",
                "insert into rs_smart_tessere (id_ordine_operazione, idcinema, stato) values (1, 1, 1)",
                "insert into rs_smart_tessere (id_ordine_operazione, idcinema, stato) values (2, 1, 1)",
                "insert into rs_smart_tessere (id_ordine_operazione, idcinema, stato) values (3, 1, 1)",
                "insert into rs_smart_tessere (id_ordine_operazione, idcinema, stato) values (4, 1, 0)",
                "insert into rs_tessere (id_ordine_operazione, idcinema) values (5, 1)");
        }

        [Fact]
        public void TellsTheSidesApartAndFindsTheirService()
        {
            Open("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");
            // Each side is told apart by its window title.
            Assert.Equal("Trasferimento Tessere dal Cinema al Databse Centrale", oMonitor.Text);
            Assert.True(Pump(() => StartStop.Enabled && StartStop.Text == "Avvia Servizio"));
            oMonitor.Dispose();
            oService.Dispose();

            Open("WServiceTransferHubToCinema", "WServiceTransferHubToCinema");
            Assert.Equal("Trasferimento Tessere da Databse Centrale ai Cinema", oMonitor.Text);
            Assert.True(Pump(() => StartStop.Enabled && StartStop.Text == "Avvia Servizio"));
        }

        [Fact]
        public void TheStartStopButtonStopsAndStartsTheService()
        {
            Open("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");
            oService.Start();
            // The first pid is kept, to check that a stop ends that process and a start brings up
            // a new one.
            int nFirstPid = oService.Pid;
            Assert.True(Pump(() => StartStop.Enabled && StartStop.Text == "Arresta Servizio"));

            StartStop.PerformClick();
            // Stopping is given up to 60 seconds.
            Assert.True(Pump(() => !ServiceHost.Alive(nFirstPid) && StartStop.Enabled && StartStop.Text == "Avvia Servizio", 60));

            StartStop.PerformClick();
            Assert.True(Pump(() => oService.ReadPid() && oService.Pid != nFirstPid && StartStop.Enabled && StartStop.Text == "Arresta Servizio"));
        }

        [Fact]
        public void TheCounterShowsEachCinemasMovementsOnTheHubSide()
        {
            // Cinema 3 points at NOWHERE, so its rows must show "Errore Connessione". The hub
            // holds two card rows for cinema 1 and one balance row for cinema 2.
            Db.Exec("INET", "delete from rrs_smart_tessere", "delete from rrs_tessere", "delete from elenco_cinema",
                "insert into elenco_cinema values (1, 'Cinema Uno', 'Uno', 'CINEMA1', 1)",
                "insert into elenco_cinema values (2, 'Cinema Due', 'Due', 'CINEMA2', 1)",
                "insert into elenco_cinema values (3, 'Cinema Tre', 'Tre', 'NOWHERE', 1)",
                "insert into rrs_smart_tessere (id_ordine_operazione_ho, idcinema) values (1, 1)",
                "insert into rrs_smart_tessere (id_ordine_operazione_ho, idcinema) values (2, 1)",
                "insert into rrs_tessere (id_ordine_operazione_ho, idcinema) values (3, 2)");
            PendingAtCinema1();
            Db.Exec("CINEMA2", "delete from rs_smart_tessere", "delete from rs_tessere",
                "insert into rs_tessere (id_ordine_operazione, idcinema) values (1, 2)",
                "insert into rs_tessere (id_ordine_operazione, idcinema) values (2, 2)");
            Open("WServiceTransferHubToCinema", "WServiceTransferHubToCinema");

            ClickCounter();
            // There are 8 rows: TESSERE and RATEI for cinemas 1, 2 and 3, plus the -1 totals. For
            // TESSERE, the totals are 2 on the hub and 3 at the cinemas (3 + 0); for RATEI, 1 on
            // the hub and 3 at the cinemas (1 + 2).
            Assert.Equal(8, Control<DataGridView>(oMonitor, "dgvStatistics").Rows.Count);
            Assert.Equal(new[] { "2", "3" }, Row("-1", "TESSERE"));
            Assert.Equal(new[] { "1", "3" }, Row("-1", "RATEI"));
            Assert.Equal(new[] { "2", "3" }, Row("1", "TESSERE"));
            Assert.Equal(new[] { "0", "1" }, Row("1", "RATEI"));
            Assert.Equal(new[] { "0", "0" }, Row("2", "TESSERE"));
            Assert.Equal(new[] { "1", "2" }, Row("2", "RATEI"));
            Assert.Equal(new[] { "0", "Errore Connessione" }, Row("3", "TESSERE"));
            Assert.Equal(new[] { "0", "Errore Connessione" }, Row("3", "RATEI"));
            // The label starts with 3, the number of hub rows (2 + 1).
            Assert.StartsWith("3", Control<Label>(oMonitor, "lblCounter").Text);
        }

        [Fact]
        public void TheCounterShowsOneRowPerTipoOnTheCinemaSide()
        {
            PendingAtCinema1();
            Open("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");

            ClickCounter();
            DataGridView grid = Control<DataGridView>(oMonitor, "dgvStatistics");
            Assert.Equal(2, grid.Rows.Count);
            // The cinema-side grid has only tipo and count. TESSERE counts 3, leaving out the
            // stato 0 card.
            Assert.Equal(new[] { "TESSERE", "3" }, new[] { grid.Rows[0].Cells[0].Value.ToString(), grid.Rows[0].Cells[1].Value.ToString() });
            Assert.Equal(new[] { "RATEI", "1" }, new[] { grid.Rows[1].Cells[0].Value.ToString(), grid.Rows[1].Cells[1].Value.ToString() });
            // The label starts with 5, matching all five rows inserted at cinema 1.
            Assert.StartsWith("5", Control<Label>(oMonitor, "lblCounter").Text);
        }

        [Fact]
        public void ConfiguraSavesAnEditToTheIni()
        {
            Open("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");
            OnDialog<frmConfig>(dialog =>
            {
                TextBox text = Control<TextBox>(dialog, "txtConfig");
                // The edit only takes effect if the service's ini holds WAIT_TIME=2000.
                text.Text = text.Text.Replace("WAIT_TIME=2000", "WAIT_TIME=3000");
                Control<Button>(dialog, "btnSave").PerformClick();
            });
            // The answer is registered before the click, because the click does not return until
            // the dialog closes.
            Control<Button>(oMonitor, "btnConfig").PerformClick();
            Assert.Contains("WAIT_TIME=3000", File.ReadAllText(oService.Ini));
        }

        [Fact]
        public void VisualizzaLogShowsTheLogWhileAServiceHoldsIt()
        {
            Open("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");
            string text = "";
            // FileShare.ReadWrite lets the monitor open the log while this writer keeps it open,
            // as a running service would.
            using (var log = new StreamWriter(new FileStream(Path.Combine(oService.Folder, "TransferTessere.log"), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)))
            {
                log.Write("riga di prova");
                log.Flush();
                OnDialog<frmLogs>(dialog =>
                {
                    text = Control<TextBox>(dialog, "txtLog").Text;
                    // Closing the dialog lets the click return, so the writer can then be
                    // disposed.
                    dialog.Close();
                });
                Control<Button>(oMonitor, "btnShowLogs").PerformClick();
            }
            Assert.Equal("riga di prova", text);
        }
    }
}

/*
 * Shows how far a card-transfer Windows service has got and lets the user start or stop that
 * service. The first activation reads an .ini file, which sets the direction (hub to cinemas, or
 * cinema to hub) and the database credentials, then binds a ServiceController; from then on a 500
 * ms timer keeps the start/stop button in step with the service state. Clicking the counter label
 * starts CountStatistics on a worker thread. It queries Oracle for pending record counts, fills
 * the grid and, in hub mode, polls each cinema's own database. Because that thread never touches
 * controls directly, every grid and label change goes through small helpers that re-invoke
 * themselves on the UI thread.
 */
using System;
using System.Linq;
using System.IO;
using System.Data;
using System.Reflection;
using System.Windows.Forms;
using System.ServiceProcess;
using System.Threading;

using Priradex.Data;
using Priradex.Data.oracle;


namespace TransferMonitor
{
    public partial class frmMonitor : Form
    {
        #region "Attributi"

        /// <summary>
        /// Created lazily by ServizioExist and set back to null when the service cannot be queried,
        /// so every use goes through ServizioExist first.
        /// </summary>
        private ServiceController oService;
        private ServiceControllerStatus oStatus;
        /// <summary>
        /// True when the hub-to-cinema config file was found; it picks the service name, the window
        /// title, the connection credentials and the shape of the statistics queries.
        /// </summary>
        private bool lIsHub;
        private string cFileConfig = "";
        private string cUserHub = "";
        private string cPasswordHub = "";
        private string cDataSourceHub = "";
        private string cUserCinema = "";
        private string cPasswordCinema = "";
        private string cDataSourceCinema = "";

        /// <summary>
        /// Shared connection used only by the counting thread; CheckConnection builds it on first
        /// use and reopens it on later runs.
        /// </summary>
        private CConnectionOracle oConCounter;
        /// <summary>
        /// Holds the most recently started counting thread; lblCounter_Click replaces it on each
        /// run.
        /// </summary>
        private Thread oThreadCount;



        // Controllo primo utilizzo
        private bool lFirstTime = true; 

        #endregion 




        /// <summary>
        /// lFirstTime gates the one-time setup in OnActivated, so the constructor only builds the
        /// controls and arms that flag.
        /// </summary>
        public frmMonitor()
        {
            InitializeComponent();

            lFirstTime = true;
        }

        /// <summary>
        /// Each delegate matches the signature of one UI helper below, so that helper can pass
        /// itself to Invoke when called from the counting thread.
        /// </summary>
        private delegate void InitGridDelegate(IRecordSet oRS);
        private delegate void AddRowToGridDelegate(DataRow oRow);
        private delegate void ClearGridDelegate();
        private delegate void UpdateRowToGridDelegate(int IdCinema, string Tipo, string Text);
        private delegate void UpdateLabelCounterDelegateEnabled(bool Enabled);
        private delegate void UpdateLabelCounterDelegateText(string text);

        /// <summary>
        /// Activated fires every time the form regains focus, so lFirstTime limits the config
        /// loading and service binding to the first activation.
        /// </summary>
        protected override void OnActivated(EventArgs e)
        {
            base.OnActivated(e);

            if (lFirstTime)
            {
                bool lConfigFound = false;

                lFirstTime = false;
                // The button stays disabled until the first timer tick calls RefreshButtons(true),
                // which happens only once ServizioExist has found the service.
                btnStartStop.Enabled = false;

                // The config files are looked for in the directory this FileInfo reports for the
                // executing assembly's name.
                FileInfo fileInfo = new FileInfo(Assembly.GetExecutingAssembly().GetName().ToString());
                // If both files exist, the cinema-to-hub file wins because it is checked first. If
                // neither exists, cFileConfig stays empty and lIsHub stays false, so the
                // cinema-to-hub service name is used.
                if (File.Exists(fileInfo.Directory + "\\TransferCinemaToHub.ini") == true)
                {
                    this.cFileConfig = fileInfo.Directory + "\\TransferCinemaToHub.ini";
                    this.lIsHub = false;

                    lConfigFound = true;
                }
                else if (File.Exists(fileInfo.Directory + "\\TransferHubToCinema.ini") == true)
                {
                    this.cFileConfig = fileInfo.Directory + "\\TransferHubToCinema.ini";
                    this.lIsHub = true;

                    lConfigFound = true;
                }

                // Lettura file di configurazione
                if (lConfigFound == true)
                {
                    // Each usable line has the form KEY=VALUE; blank lines, lines starting with
                    // '#' and lines without '=' are skipped.
                    string[] Content = File.ReadAllLines(this.cFileConfig);
                    string cValue = "";
                    string cKey = "";
                    string[] buffer;

                    foreach (string riga in Content)
                    {
                        if (riga.Trim() != "" && riga.StartsWith("#") == false && riga.Contains("=") == true)
                        {
                            cKey = "";
                            cValue = "";

                            buffer = riga.Split(new char[] { '=' });
                            cKey = buffer[0];
                            cValue = buffer[1];

                            // Keys are compared exactly, with no trimming or case folding, so "
                            // USER_HUB" or "user_hub" would be ignored. Unknown keys are silently
                            // skipped, and a missing key leaves its field as the empty string.
                            switch (cKey)
                            {
                                case "USER_CINEMA":
                                    this.cUserCinema = cValue;
                                    break;
                                case "PASSWORD_CINEMA":
                                    this.cPasswordCinema = cValue;
                                    break;
                                case "DATASOURCE_CINEMA":
                                    this.cDataSourceCinema = cValue;
                                    break;
                                case "USER_HUB":
                                    this.cUserHub = cValue;
                                    break;
                                case "PASSWORD_HUB":
                                    this.cPasswordHub = cValue;
                                    break;
                                case "DATASOURCE_HUB":
                                    this.cDataSourceHub = cValue;
                                    break;
                            }
                        }
                    }
                }

                // Controllo esistenza servizio
                this.ServizioExist();
            }
        }

        #region "Gestione Stato Servizio"

        /// <summary>
        /// Returns whether the Windows service for the current direction can be queried, and starts
        /// or stops the polling timer to match. Reading Status throws when the service is not
        /// installed; the catch then clears oService, so the next call builds a fresh controller
        /// instead of reusing a broken one.
        /// </summary>
        private bool ServizioExist()
        {
            bool lExist = false;

            try
            {
                // The controller and window title are set only once; after that, lIsHub changes
                // have no effect until oService is cleared by a failure.
                if (this.oService == null)
                {
                    if (this.lIsHub == true)
                    {
                        this.oService = new ServiceController("WServiceTransferHubToCinema");
                        this.Text = "Trasferimento Tessere da Databse Centrale ai Cinema";
                    }
                    else
                    {
                        this.oService = new ServiceController("WServiceTransferCinemaToHub");
                        this.Text = "Trasferimento Tessere dal Cinema al Databse Centrale";
                    }
                }

                this.oStatus = this.oService.Status;

                lExist = true;
            }
            catch
            {
                this.oService = null;
                lExist = false;
            }

            if (lExist == true)
            {
                // Avvio Timer per controllo 
                this.timerServizio.Start();
            }
            else
            {
                // With the timer stopped, nothing calls ServizioExist again except a Start/Stop
                // click or the counter thread's path.
                this.timerServizio.Stop();
            }

            return lExist;
        }

        #endregion 


        #region "CheckConnection"

        /// <summary>
        /// Returns true only if oConCounter ends up open, and swallows any exception from
        /// construction or Open as false. The connection string is built only when the object is
        /// first created, so it reflects the credentials read at startup.
        /// </summary>
        private bool CheckConnection()
        {
            bool lOpen = false;

            try
            {
                if (this.oConCounter == null)
                {
                    this.oConCounter = new CConnectionOracle();

                    // In hub mode the counts come from the central database; in cinema mode they
                    // come from the local database given by DATASOURCE_CINEMA.
                    if (this.lIsHub == true)
                    {
                        this.oConCounter.ConnectionString =
                            "user=" + this.cUserHub +
                            ";password=" + this.cPasswordHub +
                            ";data source=" + this.cDataSourceHub +
                            ";";
                    }
                    else
                    {
                        this.oConCounter.ConnectionString =
                            "user=cinema" +
                            ";password=<PASSWORD>" +
                            ";data source=" + this.cDataSourceCinema +
                            ";";
                    }
                }

                // Reopens only when the state is not Open, so an open connection from an earlier
                // counting run is reused.
                if (this.oConCounter != null && this.oConCounter.State != ConnectionState.Open)
                {
                    this.oConCounter.Open();
                }

                lOpen = this.oConCounter != null && this.oConCounter.State == ConnectionState.Open;
            }
            catch
            {
                lOpen = false;
            }

            return lOpen;
        }

        #endregion 


        #region "events"

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.DialogResult = DialogResult.OK;
            this.Close();
            this.Dispose();
        }

        /// <summary>
        /// The editor receives the config file path; nothing is done when no config file was found
        /// at startup, because cFileConfig is then empty.
        /// </summary>
        private void btnConfig_Click(object sender, EventArgs e)
        {
            if (File.Exists(this.cFileConfig) == true)
            {
                TransferTessere.frmConfig oFrm = new TransferTessere.frmConfig(this.cFileConfig);
                oFrm.ShowDialog();
                oFrm.Close();
                oFrm.Dispose();
            }
        }

        /// <summary>
        /// The timer is stopped first so a tick cannot re-enable the button while the service is
        /// changing state; DoEvents lets the disabled look paint before the blocking calls.
        /// </summary>
        private void btnStartStop_Click(object sender, EventArgs e)
        {
            this.timerServizio.Stop();
            this.btnStartStop.Enabled = false;
            Application.DoEvents();

            if (this.ServizioExist() == true)
            {
                this.oService.Refresh();
                this.oStatus = this.oService.Status;

                // Only the Running and Stopped states lead to an action; a service in a pending
                // state (starting, stopping, paused) is left alone.
                if (this.oService.Status == ServiceControllerStatus.Running)
                {
                    this.oService.Stop();
                }
                else if (this.oService.Status == ServiceControllerStatus.Stopped)
                {
                    this.oService.Start();
                }
            }

            // Stop and Start return without waiting for the new state, so this one-second pause
            // gives the service time to move before the button caption is refreshed.
            System.Threading.Thread.Sleep(1000);

            // Passing false keeps the button disabled here; it is re-enabled by the next timer
            // tick, at most about 500 ms after the restart below.
            this.RefreshButtons(false);
            this.timerServizio.Start();
        }

        /// <summary>
        /// The caption names the action a click will take: "Arresta" while the service runs,
        /// "Avvia" while it is stopped. Image indices 2 and 3 are the Shutdown_Box_Red and
        /// Power__Yellow entries of imageList. In pending states the caption and image are left
        /// unchanged.
        /// </summary>
        private void RefreshButtons(bool EnabledButton)
        {
            if (this.ServizioExist() == true)
            {
                try
                {
                    this.oService.Refresh();

                    if (this.oService.Status == ServiceControllerStatus.Running)
                    {
                        this.btnStartStop.Text = "Arresta Servizio";
                        this.btnStartStop.ImageIndex = 2;
                    }
                    else if (this.oService.Status == ServiceControllerStatus.Stopped)
                    {
                        this.btnStartStop.Text = "Avvia Servizio";
                        this.btnStartStop.ImageIndex = 3;
                    }

                    // The parameter can only enable the button, never disable it; disabling is
                    // done by btnStartStop_Click.
                    if (EnabledButton == true)
                    {
                        this.btnStartStop.Enabled = true;
                    }
                }
                catch (Exception)
                {
                    this.btnStartStop.Text = "Avvia Servizio";
                }
            }
        }

        /// <summary>
        /// Called every 500 ms while the service exists; besides refreshing the caption, it
        /// re-checks that the service still exists, and a failure stops the timer.
        /// </summary>
        private void timerServizio_Tick(object sender, EventArgs e)
        {
            this.RefreshButtons(true);
        }

        private void btnShowLogs_Click(object sender, EventArgs e)
        {
            frmLogs oFrm = new frmLogs();
            oFrm.ShowDialog();
            oFrm.Close();
            oFrm.Dispose();
        }

        #endregion 


        #region "ClearGrid"

        /// <summary>
        /// Removes both rows and columns so InitGrid can rebuild the column set from whatever query
        /// runs next; hub and cinema modes produce different columns.
        /// </summary>
        private void ClearGrid()
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new ClearGridDelegate(this.ClearGrid));
                return;
            }

            this.dgvStatistics.Rows.Clear();
            this.dgvStatistics.Columns.Clear();
            this.dgvStatistics.Refresh();
            Application.DoEvents();
        }

        #endregion 


        #region "InitGrid"

        /// <summary>
        /// Builds one text column per result column, in result order, and binds its header to the
        /// column name; the record set is cast to DataTable to read those columns.
        /// </summary>
        private void InitGrid(IRecordSet oRS)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new InitGridDelegate(this.InitGrid), oRS);
                return;
            }

            DataGridViewTextBoxColumn column;
            foreach (DataColumn oColumn in ((DataTable)oRS).Columns)
            {
                column = new DataGridViewTextBoxColumn();
                column.DataPropertyName = oColumn.ColumnName;
                column.HeaderText = oColumn.ColumnName;

                // The IDCINEMA column is hidden but still added, so in hub mode it stays at cell
                // index 0 where UpdateRowToGrid looks for it.
                if (oColumn.ColumnName.Trim().ToUpper() == "IDCINEMA")
                {
                    // Nascondo perché poi devo agire in base
                    // all'idcinema per aggiornare le statistiche
                    column.Visible = false;
                }

                this.dgvStatistics.Columns.Add(column);
            }

            this.dgvStatistics.Refresh();
            Application.DoEvents();
        }

        #endregion 


        #region "AddRowToGrid"

        /// <summary>
        /// Cells are filled by position: grid column i gets oRow[i]. This relies on the grid
        /// columns having been built by InitGrid from the same result set, in the same order.
        /// </summary>
        private void AddRowToGrid(DataRow oRow)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new AddRowToGridDelegate(this.AddRowToGrid), oRow);
                return;
            }

            DataGridViewRow newRow = new DataGridViewRow();
            int index = 0;
            foreach (object column in this.dgvStatistics.Columns)
            {
                DataGridViewTextBoxCell newCell = new DataGridViewTextBoxCell();
                newCell.Value = oRow[index];

                newRow.Cells.Add(newCell);
                index += 1;
            }

            this.dgvStatistics.Rows.Add(newRow);
            this.dgvStatistics.Refresh();
            Application.DoEvents();
        }

        #endregion 


        #region "UpdateRowToGrid"

        /// <summary>
        /// In hub mode the grid columns are idcinema, nome, tipo, movimenti and Remoti, so cell 0
        /// is matched against the cinema id, cell 2 against the type, and cell 4 (Remoti) receives
        /// Text. Only the first matching row is updated.
        /// </summary>
        private void UpdateRowToGrid(int IdCinema, string Tipo, string Text)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateRowToGridDelegate(this.UpdateRowToGrid), IdCinema, Tipo, Text);
                return;
            }

            // Aggiorno conteggio riga
            foreach (DataGridViewRow row in this.dgvStatistics.Rows)
            {
                // Cell values are compared as strings, so the id must print the same way the query
                // returned it.
                if (row.Cells[0].Value.ToString() == IdCinema.ToString() &&
                    row.Cells[2].Value.ToString() == Tipo)
                {
                    row.Cells[4].Value = Text;
                    this.dgvStatistics.Refresh();
                    Application.DoEvents();
                    break;
                }
            }

            // Aggiorno conteggio tot
            if (IdCinema != -1)
            {
                try
                {
                    int MovimentiAdd = int.Parse(Text);

                    foreach (DataGridViewRow row in this.dgvStatistics.Rows)
                    {
                        if (row.Cells[0].Value.ToString() == "-1" &&
                            row.Cells[2].Value.ToString() == Tipo)
                        {
                            int MovimentiTot = 0;
                            // The total row starts as "In Attesa...", which does not parse, so the
                            // first numeric count replaces it. Example: TESSERE counts of 5 and
                            // then 3 leave "5" and then "8" in the -1 row.
                            try
                            {
                                MovimentiTot = int.Parse(row.Cells[4].Value.ToString());
                                MovimentiTot += MovimentiAdd;
                            }
                            catch
                            {
                                MovimentiTot = MovimentiAdd;
                            }

                            row.Cells[4].Value = MovimentiTot.ToString();
                            this.dgvStatistics.Refresh();
                            Application.DoEvents();
                            break;
                        }
                    }
                }
                catch
                {
                }
            }
        }

        #endregion 


        #region "UpdateLabelCounter"

        /// <summary>
        /// Disabling the label doubles as a busy flag: lblCounter_Click starts a new count only
        /// while the label is enabled.
        /// </summary>
        private void UpdateLabelCounterEnabled(bool Enabled)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateLabelCounterDelegateEnabled(this.UpdateLabelCounterEnabled), Enabled);
                return;
            }

            this.lblCounter.Enabled = Enabled;
            this.lblCounter.Refresh();
            Application.DoEvents();
        }

        private void UpdateLabelCounterText(string Text)
        {
            if (this.InvokeRequired == true)
            {
                this.Invoke(new UpdateLabelCounterDelegateText(this.UpdateLabelCounterText), Text);
                return;
            }

            this.lblCounter.Text = Text;
            this.lblCounter.Refresh();
            Application.DoEvents();
        }

        #endregion 


        #region "Statistics"

        /// <summary>
        /// Runs on the worker thread started by lblCounter_Click. It takes a total pending count,
        /// builds the grid, takes the total again and turns the difference into a rate and an
        /// estimated end time on the label. Every failure is swallowed, and the label is always
        /// re-enabled at the end, so another run can be started.
        /// </summary>
        private void CountStatistics()
        {
            this.UpdateLabelCounterEnabled(false);

            // start is reset just before the first count query, so the rate is measured from that
            // query to the second total count further down.
            DateTime start = DateTime.Now;
            string cTime = "";

            decimal totaleDaElaborare = 0;
            decimal totaleDaElaborareNow = 0;

            try
            {
                // Connessione
                this.UpdateLabelCounterText("Connessione...");
                if (this.CheckConnection() == true)
                {
                    string cSQL = "";
                    CRecordSetOracle oRSCount = null;

                    // Pulizia griglia
                    this.ClearGrid();

                    this.UpdateLabelCounterText("Caricamento...");
                    // Conteggio record da elaborare
                    try
                    {
                        // Both modes add the row counts of a cards table and an installments
                        // table; hub mode reads the rrs_ tables and cinema mode reads the rs_
                        // tables.
                        if (this.lIsHub == true)
                        {cSQL = 
                         " select sum(numero) as numero from ("+
                         " select nvl(count(*),0) as numero from rrs_smart_tessere "+
                         " union all select nvl(count(*),0) as numero from rrs_tessere)";
                        }
                        else
                        {cSQL = 
                         " select sum(numero) as numero from ("+
                         " select nvl(count(*),0) as numero from rs_smart_tessere "+
                         " union all select nvl(count(*),0) as numero from rs_tessere)";
                        }

                        start = DateTime.Now;
                        oRSCount = (CRecordSetOracle)this.oConCounter.ExecuteQuery(cSQL);
                        // If the count is null or missing, totaleDaElaborare stays 0 and the
                        // estimate section below is skipped entirely.
                        if (oRSCount.EOF == false && oRSCount.Fields("numero").IsNull == false)
                        {
                            totaleDaElaborare = decimal.Parse(oRSCount.Fields("numero").Value.ToString());
                            cTime = totaleDaElaborare.ToString();
                        }

                        this.UpdateLabelCounterText(cTime + " conteggio...");
                        oRSCount.Close();
                    }
                    catch
                    {
                    }


                    // Conteggio record da elaborare e record inviati per cinema
                    try
                    {
                        cSQL = "";
                        // Hub mode builds the grid described at UpdateRowToGrid, one row per
                        // cinema and type with an id -1 'tutti' total row; cinema mode builds a
                        // grid with just a tipo and a movimenti column.
                        if (this.lIsHub == true)
                        {
                            cSQL += " select";
                            cSQL += " e.idcinema,";
                            cSQL += " e.nome,";
                            cSQL += " e.tipo,";
                            cSQL += " nvl(v.movimenti,0) as movimenti,";
                            cSQL += " 'In Attesa...' as Remoti";
                            cSQL += " from";
                            cSQL += " (";
                            cSQL += " select 'TESSERE' as tipo, idcinema, count(*) as movimenti from rrs_smart_tessere group by idcinema";
                            cSQL += " union all";
                            cSQL += " select 'RATEI' as tipo, idcinema, count(*) as movimenti from rrs_tessere group by idcinema";
                            cSQL += " union all";
                            cSQL += " (";
                            cSQL += " select 'TESSERE' as tipo, -1 as idcinema, count(*) as movimenti from rrs_smart_tessere";
                            cSQL += " union all";
                            cSQL += " select 'RATEI' as tipo, -1 as idcinema, count(*) as movimenti from rrs_tessere";
                            cSQL += " )";
                            cSQL += " ) v,";
                            cSQL += " (";
                            cSQL += " select";
                            cSQL += "  e.idcinema,";
                            cSQL += "  e.nome,";
                            cSQL += "  t.tipo";
                            cSQL += "  from";
                            cSQL += "  (";
                            cSQL += "   select 'TESSERE' as tipo from dual";
                            cSQL += "   union all";
                            cSQL += "   select 'RATEI' as tipo from dual";
                            cSQL += "  ) t,";
                            cSQL += "  (select idcinema, nome from elenco_cinema ";
                            cSQL += "   union all";
                            cSQL += "   select -1 as idcinema, 'tutti' as nome from dual";
                            cSQL += "  ) e";
                            cSQL += " ) e";
                            cSQL += " where";
                            // The (+) outer join keeps every cinema/type pair, even one with no
                            // pending rows; nvl then shows its movimenti as 0.
                            cSQL += " e.idcinema = v.idcinema(+)";
                            cSQL += " and";
                            cSQL += " e.tipo = v.tipo(+)";
                            cSQL += " order by";
                            // decode puts the id -1 total rows first, then the cinemas in id
                            // order.
                            cSQL += " decode(e.idcinema,-1,0,1), e.idcinema";

                            
                            oRSCount = (CRecordSetOracle)this.oConCounter.ExecuteQuery(cSQL);
                            if (oRSCount.EOF == false)
                            {
                                this.InitGrid(oRSCount);
                                foreach (DataRow oRow in ((DataTable)oRSCount).Rows)
                                {
                                    this.AddRowToGrid(oRow);
                                }
                            }
                            oRSCount.Close();


                            // Conteggio statistiche remote
                            cSQL = "select * from elenco_cinema";
                            oRSCount = (CRecordSetOracle)this.oConCounter.ExecuteQuery(cSQL);
                            // Each cinema in elenco_cinema is contacted in turn through its
                            // tns_name with the USER_CINEMA credentials; its count is written into
                            // the Remoti column and also added to the total row by
                            // UpdateRowToGrid.
                            while (oRSCount.EOF == false)
                            {
                                CConnectionOracle oCon = new CConnectionOracle();
                                // The id is parsed before the try, so a non-numeric idcinema
                                // breaks out of the whole loop into the outer catch instead of
                                // marking one row as failed.
                                int IdCinema = int.Parse(oRSCount.Fields("idcinema").Value.ToString());

                                try
                                {
                                    oCon.ConnectionString =
                                        "user=" + this.cUserCinema +
                                        ";password=" + this.cPasswordCinema +
                                        ";data source=" + oRSCount.Fields("tns_name").Value.ToString() +
                                        ";";

                                    if (oCon.Open() == true)
                                    {
                                        this.UpdateRowToGrid(IdCinema, "TESSERE", "Connesso...");
                                        this.UpdateRowToGrid(IdCinema, "RATEI", "Connesso...");

                                        // A cinema is marked "Connesso..." first and then
                                        // "Caricamento..." per type, so the grid shows which
                                        // remote query is still running.
                                        this.UpdateRowToGrid(IdCinema, "TESSERE", "Caricamento...");

                                        // Devi leggere dati delle tessere anche se stato = 0
                                        // in quanto deve inviare le tessere anche nuove emesse internamente 
                                        if (IdCinema == 0)
                                        {
                                            cSQL = "select nvl(count(*),0) as movimenti from cinema.rs_smart_tessere";
                                        }
                                        else
                                        {
                                            cSQL = "select nvl(count(*),0) as movimenti from cinema.rs_smart_tessere where stato = 1";
                                        }

                                        CRecordSetOracle oRSRemoteCount = (CRecordSetOracle)oCon.ExecuteQuery(cSQL);
                                        if (oRSRemoteCount.EOF == false && oRSRemoteCount.Fields("movimenti").IsNull == false)
                                        {
                                            this.UpdateRowToGrid(IdCinema, "TESSERE", oRSRemoteCount.Fields("movimenti").Value.ToString());
                                        }
                                        oRSRemoteCount.Close();

                                        this.UpdateRowToGrid(IdCinema, "RATEI", "Caricamento...");

                                        cSQL = "select nvl(count(*),0) as movimenti from cinema.rs_tessere";
                                        oRSRemoteCount = (CRecordSetOracle)oCon.ExecuteQuery(cSQL);
                                        if (oRSRemoteCount.EOF == false && oRSRemoteCount.Fields("movimenti").IsNull == false)
                                        {
                                            this.UpdateRowToGrid(IdCinema, "RATEI", oRSRemoteCount.Fields("movimenti").Value.ToString());
                                        }
                                        oRSRemoteCount.Close();

                                        oCon.Close();
                                    }
                                    else
                                    {
                                        this.UpdateRowToGrid(IdCinema, "TESSERE", "Errore Connessione");
                                        this.UpdateRowToGrid(IdCinema, "RATEI", "Errore Connessione");
                                    }
                                }
                                catch (System.Exception)
                                {
                                    this.UpdateRowToGrid(IdCinema, "TESSERE", "Errore Connessione");
                                    this.UpdateRowToGrid(IdCinema, "RATEI", "Errore Connessione");
                                    oCon.Dispose();
                                }

                                oRSCount.MoveNext();
                            }
                            oRSCount.Close();
                        }
                        else
                        {
                            // In cinema mode only cards with stato = 1 are counted here, while the
                            // total count above takes every row of rs_smart_tessere.
                            cSQL += " select 'TESSERE' as tipo,count(*) as movimenti from rs_smart_tessere where stato = 1";
                            cSQL += " union all";
                            cSQL += " select 'RATEI' as tipo,count(*) as movimenti from rs_tessere";

                            oRSCount = (CRecordSetOracle)this.oConCounter.ExecuteQuery(cSQL);
                            if (oRSCount.EOF == false)
                            {
                                this.InitGrid(oRSCount);
                                foreach (DataRow oRow in ((DataTable)oRSCount).Rows)
                                {
                                    this.AddRowToGrid(oRow);
                                }
                            }
                            oRSCount.Close();
                        }
                    }
                    catch
                    {
                    }


                    // Comparo il totale di record che devono essere elaborate all'inizio dell'elaborazione
                    // con il totale di record AL MOMENTO elaborate in una seconda query, se di differenza
                    // facendo la differenza ottengo quello elaborato
                    // mentre con il totale all'inizio che avevo salvato in precedenza
                    // posso conoscere dopo quanto tempo terminerà l'elaborazione e chiamo
                    // il metodo UpdateLabelCounter per mostrare il tutto
                    if (totaleDaElaborare > 0)
                    {
                        try
                        {
                            if (this.lIsHub == true)
                            {
                                cSQL = "select sum(numero) as numero from (select nvl(count(*),0) as numero from rrs_smart_tessere " +
                                    "union all select nvl(count(*),0) as numero from rrs_tessere)";
                            }
                            else
                            {
                                cSQL = "select sum(numero) as numero from (select nvl(count(*),0) as numero from rs_smart_tessere " +
                                    "union all select nvl(count(*),0) as numero from rs_tessere)";
                            }

                            // The interval runs from just before the first total count to here, so
                            // it covers the whole grid and remote-polling phase.
                            DateTime end = DateTime.Now;                            
                            oRSCount = (CRecordSetOracle)this.oConCounter.ExecuteQuery(cSQL);
                            if (oRSCount.EOF == false && oRSCount.Fields("numero").IsNull == false)
                            {
                                totaleDaElaborareNow = decimal.Parse(oRSCount.Fields("numero").Value.ToString());
                            }
                            oRSCount.Close();


                            // Trasmissioni da eseguire
                            if (totaleDaElaborareNow < totaleDaElaborare)
                            {
                                // Calcolo totale trasmissoni
                                decimal totaleTrasmissioni = totaleDaElaborare - totaleDaElaborareNow;

                                // Aggiungo totale trasmissioni
                                // Example: 1200 at the start and 900 now append "1200 -> 900
                                // (300)".
                                cTime += " -> " + totaleDaElaborareNow.ToString() + " (" + totaleTrasmissioni.ToString() + ")";

                                // Calcolo trasmissioni trasmissioni per secondo
                                decimal totalTime = (decimal)(end - start).TotalSeconds;
                                decimal trasmissioniPerSec = 0;
                                decimal secondiRimanenti = 0;
                                decimal hour = 0;
                                decimal minute = 0;
                                if (totaleTrasmissioni > 0 && totalTime > 0)
                                {
                                    // Example: 1200 at the start, 900 now and 60 seconds elapsed
                                    // give 300 / 60 = 5 per second, and 900 / 5 = 180 seconds
                                    // remaining.
                                    trasmissioniPerSec = totaleTrasmissioni / totalTime;
                                    cTime += " " + Math.Round(trasmissioniPerSec, 0) + " per sec.";


                                    // Calcolo data/ora di fine trasmissione
                                    secondiRimanenti = totaleDaElaborareNow / trasmissioniPerSec;
                                    // The end time is now plus the remaining seconds, computed
                                    // before secondiRimanenti is broken down into hours and
                                    // minutes below.
                                    end = end.AddSeconds((double)secondiRimanenti);


                                    // Mostro formattato in base alla quantità
                                    if (secondiRimanenti >= 3600)
                                    {
                                        hour = Math.Truncate(secondiRimanenti / 3600);
                                        secondiRimanenti = secondiRimanenti - (hour * 3600);

                                        cTime += " " + hour.ToString() + " ore";
                                    }

                                    if (secondiRimanenti >= 60)
                                    {
                                        minute = Math.Truncate(secondiRimanenti / 60);
                                        secondiRimanenti = secondiRimanenti - (minute * 60);

                                        cTime += " " + minute.ToString() + " min.";
                                    }

                                    secondiRimanenti = Math.Round(secondiRimanenti, 0); 
                                    cTime += " " + secondiRimanenti.ToString() + " sec.";

                                    cTime += " termine " + end.ToShortDateString() + " " + end.ToLongTimeString();
                                }
                                else
                                {
                                    cTime += " Nessun movimento elaborato.";
                                }
                            }
                            else
                            {
                                cTime += " Nessun movimento elaborato."; 
                            }

                            this.UpdateLabelCounterText(cTime);
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
            }
            catch (Exception)
            {
            }

            // Runs even after a failed connection or query, so the label never stays locked in its
            // busy state.
            this.UpdateLabelCounterEnabled(true);
        }

        /// <summary>
        /// The label's enabled state guards against overlapping runs: it is turned off here on the
        /// UI thread before the worker starts, and CountStatistics turns it back on when finished.
        /// </summary>
        private void lblCounter_Click(object sender, EventArgs e)
        {
            if (this.lblCounter.Enabled == true)
            {
                this.lblCounter.Enabled = false;
                this.oThreadCount = new Thread(new ThreadStart(this.CountStatistics));
                this.oThreadCount.Start();
            }
        }

        #endregion 
    }
}

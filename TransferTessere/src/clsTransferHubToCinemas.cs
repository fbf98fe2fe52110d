/*
 * Copies data from a central hub Oracle database out to each enabled cinema, running one worker
 * per cinema with a cap on how many run at once. LoadConfiguration reads the ini file beside the
 * executable, waits for the hub connection, fills CinemasList from ELENCO_CINEMA, prepares the two
 * RRS_*_NOT_EXPORTED tables and arms a watcher on the ini file. ExportCinemas is the long-running
 * loop. It reloads configuration when the watcher has flagged a change and no worker is running,
 * queues idle cinemas and starts them up to MAX_THREADS. In the 5 o'clock hour it lets workers
 * drain and empties RS_SMART_TESSERE and RS_TESSERE. AskToStop and the watcher reach the loop only
 * through the lAskToStop and lWaitingToReload flags.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;

namespace TransferTessere
{
    /// <summary>
    /// Holds the hub connection and the scheduling state used by ExportCinemas; one instance drives
    /// one loop.
    /// </summary>
    public class clsTransferHubToCinemas
    {
        /// <summary>
        /// Upper bound on entries in CinemasThreads; at 0, which LoadConfiguration resets it to, no
        /// cinema is ever started.
        /// </summary>
        int nMaxThreads;
        /// <summary>
        /// Handed to each clsCinemaDescriptor when it is built, so a new value reaches cinemas only
        /// through the descriptors built by the next reload.
        /// </summary>
        int nMaxTransfer;
        /// <summary>
        /// Milliseconds slept after each cinema start and on each pass without a usable
        /// configuration. LoadConfiguration does not reset it, so it keeps its last value when
        /// WAIT_TIME is absent, and is 0 before any load.
        /// </summary>
        int nWaitTime;
        /// <summary>
        /// Result of the last LoadConfiguration call made by ExportCinemas; while false the loop
        /// only sleeps.
        /// </summary>
        bool lCanExecute;
        /// <summary>
        /// Set from another thread by AskToStop; the loop then tells running workers to stop and
        /// exits once CinemasThreads is empty.
        /// </summary>
        bool lAskToStop;

        /// <summary>
        /// Full path of the ini file located by the last LoadConfiguration.
        /// </summary>
        string cFileConfig = "";
        /// <summary>
        /// Kept together with the delegate below so RemoveHandlers can detach exactly the delegate
        /// AddHandlers attached.
        /// </summary>
        FileSystemWatcher oFileConfigWatcher;
        FileSystemEventHandler oFileConfigEventHandler;
        /// <summary>
        /// Starts true so the first pass of ExportCinemas loads the configuration; cleared at the
        /// start of LoadConfiguration and raised again by CaptureFileIniChange.
        /// </summary>
        bool lWaitingToReload = true;

        /// <summary>
        /// IdCinema to clsCinemaDescriptor for every enabled cinema read from the hub; cleared and
        /// refilled on each reload.
        /// </summary>
        System.Collections.SortedList CinemasList = new System.Collections.SortedList();
        /// <summary>
        /// IdCinema to descriptor for cinemas started and not yet seen idle; its count drives
        /// Working, the MAX_THREADS cap and the reload and stop checks.
        /// </summary>
        System.Collections.SortedList CinemasThreads = new System.Collections.SortedList();

        string cUserHub = "";
        string cPasswordHub = "";
        string cDataSourceHub = "";
        /// <summary>
        /// Created on demand by CheckConnection and set back to null whenever a check fails, so the
        /// next check rebuilds it.
        /// </summary>
        Priradex.Data.IConnection ConnectionHUB = null;

        /// <summary>
        /// Credentials given to every cinema descriptor; each cinema's data source comes from its
        /// own tns_name column instead.
        /// </summary>
        string cUserCinema = "";
        string cPasswordCinema = "";
        public clsTransferHubToCinemas()
        {
        }
        /// <summary>
        /// Makes sure Connection is an open, working Oracle connection, building it from User,
        /// Password and DataSource when it is null. It opens the connection if needed, then runs a
        /// SYSDATE query on dual as a live probe, returning true only when that query yields a
        /// non-null value. On any failure it closes the connection and nulls the caller's variable
        /// through ref, so the next call starts again with a fresh connection.
        /// </summary>
        public static bool CheckConnection(ref Priradex.Data.IConnection Connection, string User, string Password, string DataSource)
        {
            clsLogger.Debug("clsTransferHubToCinemas.CheckConnection INIZIO User = " + User + " DataSource = " + DataSource);
            bool lRet = false;
            try
            {
                if (Connection == null)
                {
                    clsLogger.Debug("clsTransferHubToCinemas.CheckConnection Costruttore connessione");
                    Connection = new Priradex.Data.oracle.CConnectionOracle();
                    Connection.ConnectionString = "user=" + User + ";password=" + Password + ";data source=" + DataSource+";";
                }
                if (Connection != null && Connection.State != System.Data.ConnectionState.Open)
                {
                    try
                    {
                        clsLogger.Debug("clsTransferHubToCinemas.CheckConnection Apertura connessione");
                        // An open failure is only logged here; the state test below then routes
                        // control to the failure path.
                        Connection.Open();
                    }
                    catch (Exception exOpen)
                    {
                        clsLogger.Error("clsTransferHubToCinemas.CheckConnection User = " + User + " DataSource = " + DataSource + " exOpen", exOpen);
                    }
                }
                if (Connection != null && Connection.State == System.Data.ConnectionState.Open)
                {
                    try
                    {
                        string cSql = "select SYSDATE as DATA_SISTEMA from dual";
                        Priradex.Data.IRecordSet oRs = (Priradex.Data.IRecordSet)Connection.ExecuteQuery(cSql);
                        // A row with a non-null date proves the session can actually run queries,
                        // not only that Open returned.
                        lRet = !oRs.EOF && !oRs.Fields("DATA_SISTEMA").IsNull;
                        if (!lRet)
                        {
                            clsLogger.Warn("clsTransferHubToCinemas.CheckConnection richiesta sysdate NULLO");
                        }
                        oRs.Close();
                    }
                    catch (Exception exGetSysdate)
                    {
                        clsLogger.Error("clsTransferHubToCinemas.CheckConnection User = " + User + " DataSource = " + DataSource + " exGetSysdate", exGetSysdate);
                        lRet = false;
                    }
                }
                else
                {
                    if (Connection != null)
                    {
                        clsLogger.Warn("clsTransferHubToCinemas.CheckConnection Apertura connessione fallita");
                    }
                }
            }
            catch (Exception exCheckConnection)
            {
                lRet = false;
                clsLogger.Error("clsTransferHubToCinemas.CheckConnection User = "+User+" DataSource = "+DataSource+" exCheckConnection",exCheckConnection);
            }
            // The empty catch also absorbs Close on a connection that was never created or is
            // already broken.
            if(lRet==false)
            {
                try
                {
                    Connection.Close();
                }
                catch { }
                // Clearing the ref makes the next call construct a new connection instead of
                // retrying the failed one.
                Connection = null;
            }
            clsLogger.Debug("clsTransferHubToCinemas.CheckConnection FINE lRet = " + lRet.ToString());
            return lRet;
        }

        /// <summary>
        /// Checks the stored hub connection, letting clsTransferCinemaToHub.CheckConnection replace
        /// or clear ConnectionHUB through ref.
        /// </summary>
        public bool CheckConnectionHUB()
        {
             return clsTransferCinemaToHub.CheckConnection(ref ConnectionHUB, cUserHub, cPasswordHub, cDataSourceHub);
        }

        /// <summary>
        /// Rebuilds every setting and the cinema list, returning true only when the ini file and
        /// tnsnames.ora exist, every number parses, the hub answers and the cinema query succeeds.
        /// The old watcher is removed first and a new one is armed only on success. The call
        /// blocks, retrying once a second, until the hub connection check passes.
        /// </summary>
        public bool LoadConfiguration()
        {
            clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration BEGIN");
            bool lRet = false;
            // Counts go to 0 and credentials and data source to fixed defaults before reading, so
            // keys missing from the file fall back to these.
            nMaxThreads = 0;
            nMaxTransfer = 0;
            cFileConfig = "";
            CinemasList.Clear();
            // Cleared before reading, so only a change flagged after this point asks for another
            // reload.
            lWaitingToReload = false;
            cUserHub = "cinema";
            cPasswordHub = "cinema";
            cDataSourceHub = "inet";
            cUserCinema = "cinema";
            cPasswordCinema = "cinema";
            try
            {
                RemoveHandlers();

                // Folder of the entry executable with its trailing separator, found by deleting
                // the module file name from the full path; C:\svc\Transfer.exe gives C:\svc\.
                string cPathExe = System.Reflection.Assembly.GetEntryAssembly().Location.Replace(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.Name, "");
                string cFile = cPathExe + @"TransferHubToCinema.ini";
                cFileConfig = cFile;
                lRet = System.IO.File.Exists(cFile);
                if (!lRet)
                {
                    clsLogger.Warn("clsTransferHubToCinemas.LoadConfiguration Impossibile trovare il file di configurazione " + cFile);
                }
                else
                {
                    string[] cLines = System.IO.File.ReadAllLines(cFile);
                    string cCmd,cVal;
                    foreach (string cLine in cLines)
                    {
                        cCmd="";
                        cVal="";
                        // Skips blank lines, lines beginning with # and lines without =. Key and
                        // value are the pieces around the = and are not trimmed, so keys must
                        // match the cases below exactly with no spaces around the =.
                        if (cLine.Trim()!="" && cLine.StartsWith("#") == false && cLine.Contains("="))
                        {
                            string[] cTmp = cLine.Split('=');
                            cCmd = cTmp[0];
                            cVal = cTmp[1];
                            switch (cCmd)
                            {
                                case "WAIT_TIME":
                                    // int.Parse throws on a non-numeric value; the outer catch
                                    // then makes the whole load return false.
                                    nWaitTime = int.Parse(cVal);
                                    break;
                                case "MAX_THREADS":
                                    nMaxThreads = int.Parse(cVal);
                                    // A value of 0 or less is only logged and the load still
                                    // succeeds; with MAX_THREADS at 0 ExportCinemas starts no
                                    // cinema.
                                    if (nMaxThreads > 0)
                                    {
                                        clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration nMaxThreads = " + nMaxThreads.ToString());
                                    }
                                    else
                                    {
                                        clsLogger.Warn("clsTransferHubToCinemas.LoadConfiguration ERROR nMaxThreads " + nMaxThreads.ToString());
                                    }
                                    break;
                                case "MAX_TRANSFERS_PER_THREAD":
                                    nMaxTransfer = int.Parse(cVal);
                                    if (nMaxTransfer > 0)
                                    {
                                        clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration nMaxTransfer = " + nMaxTransfer.ToString());
                                    }
                                    else
                                    {
                                        clsLogger.Warn("clsTransferHubToCinemas.LoadConfiguration ERROR nMaxTransfer " + nMaxTransfer.ToString());
                                    }
                                    break;
                                case "USER_CINEMA":
                                    cUserCinema = cVal;
                                    break;
                                case "PASSWORD_CINEMA":
                                    cPasswordCinema = cVal;
                                    break;
                                case "USER_HUB":
                                    cUserHub = cVal;
                                    break;
                                case "PASSWORD_HUB":
                                    cPasswordHub = cVal;
                                    break;
                                case "DATASOURCE_HUB":
                                    cDataSourceHub = cVal;
                                    break;
                                // Unknown keys are logged and otherwise ignored.
                                default:
                                    clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration Parametro sconosciuto");
                                    break;
                            }
                        }
                    }
                }
                if(lRet)
                {
                    // tnsnames.ora must sit in the executable's folder, otherwise the load fails
                    // before any database work.
                    string tnsnamesTmp = cPathExe + @"tnsnames.ora";
                    lRet = File.Exists(tnsnamesTmp);
                    if (!lRet)
                    {
                        clsLogger.Warn("clsTransferHubToCinemas.LoadConfiguration ERROR Impossibile trovare il file tnsnames.ora nella cartella del servizio " + tnsnamesTmp);
                    }
                }
                if (lRet)
                {
                    lRet = CheckConnectionHUB();
                    // Retries with one-second pauses until the hub answers, so neither this call
                    // nor the ExportCinemas pass that made it returns while the hub is down.
                    while (lRet == false)
                    {
                        System.Threading.Thread.Sleep(1000);
                        lRet = CheckConnectionHUB();
                    }
                    if (lRet)
                    {
                        // Only enabled cinemas, excluding IDCINEMA 0, in id order; that order is
                        // also the order in which ExportCinemas later fills its queue.
                        string cSql = "select * from ELENCO_CINEMA where ENABLED = 1 and IDCINEMA <> 0 order by IDCINEMA";
                        Priradex.Data.IRecordSet oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                        while (!oRs.EOF)
                        {
                            // A repeated IDCINEMA keeps the descriptor built from its first row.
                            if (!CinemasList.ContainsKey(int.Parse(oRs.Fields("idcinema").Value.ToString())))
                            {
                                // Each descriptor carries the cinema credentials and its tns_name,
                                // the per-thread transfer limit and the hub credentials.
                                clsCinemaDescriptor oCinemaDescriptor = new clsCinemaDescriptor(int.Parse(oRs.Fields("idcinema").Value.ToString()), oRs.Fields("descr").Value.ToString(), true, cUserCinema, cPasswordCinema, oRs.Fields("tns_name").Value.ToString(), nMaxTransfer, cUserHub, cPasswordHub, cDataSourceHub);
                                CinemasList.Add(oCinemaDescriptor.IdCinema, oCinemaDescriptor);
                                clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration ListaCinema " + oCinemaDescriptor.ToString());
                            }
                            oRs.MoveNext();
                        }
                        oRs.Close();
                    }
                    if (lRet)
                    {
                        // Both results are ignored, so a failure here does not make the load fail.
                        CheckTableRRS_TEX_NOT_EXPORTED();
                        CheckTableRRS_SMART_TEX_NOT_EXPORTED();
                    }
                }
                if(lRet)
                {
                    // Re-armed only after a fully successful load.
                    AddHandlers();
                }
            }
            catch (Exception exLoadConfiguration)
            {
                lRet = false;
                clsLogger.Debug("clsTransferHubToCinemas ERROR LoadConfiguration exLoadConfiguration", exLoadConfiguration);
            }
            if (lRet == false)
            {
                clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration ERROR END");
            }
            else
            {
                clsLogger.Debug("clsTransferHubToCinemas.LoadConfiguration END OK");
            }
            return lRet;
        }
        /// <summary>
        /// Watches the ini file in the executable's folder and routes its Created and Changed
        /// events to CaptureFileIniChange.
        /// </summary>
        public void AddHandlers()
        {
            string path = System.Reflection.Assembly.GetEntryAssembly().Location.Replace(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.Name, "");
            string file = @"TransferHubToCinema.ini";
            // The trailing separator is dropped before the folder is handed to FileSystemWatcher.
            if(path.EndsWith(@"\"))
            {
                path = path.Substring(0, path.Length - 1);
            }
            oFileConfigWatcher = new FileSystemWatcher(path, file);
            oFileConfigEventHandler = new FileSystemEventHandler(CaptureFileIniChange);
            oFileConfigWatcher.Created += oFileConfigEventHandler;
            oFileConfigWatcher.Changed += oFileConfigEventHandler;
            oFileConfigWatcher.EnableRaisingEvents = true;
        }
        /// <summary>
        /// Turns events off before detaching the delegate and disposing the watcher; does nothing
        /// when no watcher has been created yet.
        /// </summary>
        public void RemoveHandlers()
        {
            if (oFileConfigWatcher != null)
            {
                oFileConfigWatcher.EnableRaisingEvents = false;
                if (oFileConfigEventHandler != null)
                {
                    oFileConfigWatcher.Created -= oFileConfigEventHandler;
                    oFileConfigWatcher.Changed -= oFileConfigEventHandler;
                }
                oFileConfigWatcher.Dispose();
                oFileConfigEventHandler = null;
            }
        }

        /// <summary>
        /// This runs on a watcher thread. The reload is only flagged, and ExportCinemas performs it
        /// on its own thread once every cinema thread has finished.
        /// </summary>
        private void CaptureFileIniChange(object sender, FileSystemEventArgs e)
        {
            lWaitingToReload = true;
        }

        /// <summary>
        /// Only raises a flag; ExportCinemas passes the request on to running workers and returns
        /// once all of them have finished.
        /// </summary>
        public void AskToStop()
        {
            lAskToStop = true;
        }
        public bool CanExecute
        {
            get
            {
                return lCanExecute;
            }
        }
        /// <summary>
        /// True while any started cinema has not yet been seen idle by the loop.
        /// </summary>
        public bool Working
        {
            get
            {
                return CinemasThreads.Count>0;
            }
        }
        /// <summary>
        /// Deletes every row of RS_SMART_TESSERE and then of RS_TESSERE on the hub, each in its own
        /// transaction, so a failure on one table rolls back only that delete and the other still
        /// runs. ExportCinemas calls it only while no cinema worker is running.
        /// </summary>
        public void Optimize()
        {
            clsLogger.Info("clsTransferHubToCinemas.Optimize Ottimizzazione archivi RS_SMART_TESSERE e RS_TESSERE");
            try
            {
                string cSql = "";
                if (CheckConnectionHUB()==false)
                {
                    clsLogger.Warn("clsTransferHubToCinemas.Optimize Impossibile stabilire la connessione al database centrale");
                }
                else
                {
                    ConnectionHUB.BeginTransaction();
                    try
                    {
                        cSql = "delete from RS_SMART_TESSERE";
                        ConnectionHUB.ExecuteNonQuery(cSql, false);
                        ConnectionHUB.EndTransaction();
                    }
                    catch (Exception exOptimizeRS_SMART_TESSERE)
                    {
                        ConnectionHUB.RollBack();
                        clsLogger.Error("clsTransferHubToCinemas.Optimize exOptimizeRS_SMART_TESSERE", exOptimizeRS_SMART_TESSERE);
                    }
                    ConnectionHUB.BeginTransaction();
                    try
                    {
                        cSql = "delete from RS_TESSERE";
                        ConnectionHUB.ExecuteNonQuery(cSql, false);
                        ConnectionHUB.EndTransaction();
                    }
                    catch (Exception exOptimizeRS_TESSERE)
                    {
                        ConnectionHUB.RollBack();
                        clsLogger.Error("clsTransferHubToCinemas.Optimize exOptimizeRS_TESSERE", exOptimizeRS_TESSERE);
                    }
                }
            }
            catch (Exception exOptimize)
            {
                clsLogger.Error("clsTransferHubToCinemas.Optimize", exOptimize);
            }
        }

        /// <summary>
        /// Main loop, run until a stop is requested and every worker has finished. Each pass
        /// reloads configuration when flagged and idle, moves workers whose Transfer is no longer
        /// working out of CinemasThreads, refills the queue, and then either runs the daily cleanup
        /// or starts queued cinemas up to nMaxThreads. The hub connection is closed when the loop
        /// ends; an exception ends the loop and is only logged.
        /// </summary>
        public void ExportCinemas()
        {
            try
            {
                clsLogger.Info("ExportCinemas: INIZIO");
                bool lContinue = true;
                bool lUseOptmize = false;
                // True until the first 5 o'clock pass uses it, so the first cleanup needs no date
                // check.
                bool lOptimize = true;
                // Date of the last cleanup; every later cleanup needs today to be a later calendar
                // day than this.
                DateTime dLastOptimize = DateTime.Now;
                clsCinemaDescriptor oCinemaDescriptor = null;
                // FIFO of descriptors awaiting a start; recreated after each reload so it holds no
                // descriptors from the previous CinemasList.
                System.Collections.Queue CinemaWaiting = new System.Collections.Queue();

                while (lContinue)
                {
                    if (lWaitingToReload)
                    {
                        clsLogger.Info("ExportCinemas: Configurazione aggiornata, in attesa di caricamento.");
                    }
                    if (lAskToStop)
                    {
                        clsLogger.Info("ExportCinemas: Richiesta interruzione.");
                    }
                    // Reload only when no worker is running, since running workers were built from
                    // the old settings.
                    if (CinemasThreads.Count == 0 && lWaitingToReload)
                    {
                        lCanExecute = LoadConfiguration();
                        CinemaWaiting = new System.Collections.Queue();
                    }
                    if (lCanExecute)
                    {
                        System.Collections.SortedList CinemasFree = new System.Collections.SortedList();
                        // Finished workers are collected first and removed afterwards, because a
                        // SortedList cannot be changed while it is being enumerated.
                        foreach (System.Collections.DictionaryEntry oDictionaryEntry in CinemasThreads)
                        {
                            oCinemaDescriptor = ((clsCinemaDescriptor)oDictionaryEntry.Value);
                            if (oCinemaDescriptor.Transfer.Working ==false)
                            {
                                if (!CinemasFree.Contains(oCinemaDescriptor.IdCinema))
                                {
                                    CinemasFree.Add(oCinemaDescriptor.IdCinema, oCinemaDescriptor);
                                }
                            }
                            else
                            {
                                // On a stop or reload request running workers are told to stop;
                                // each leaves CinemasThreads on a later pass once it reports idle.
                                if (lAskToStop == true || lWaitingToReload==true)
                                {
                                    oCinemaDescriptor.Transfer.AskToStop();
                                }
                            }
                        }
                        if (CinemasFree.Count > 0)
                        {
                            foreach (System.Collections.DictionaryEntry oDictionaryEntry in CinemasFree)
                            {
                                oCinemaDescriptor = ((clsCinemaDescriptor)oDictionaryEntry.Value);
                                CinemasThreads.Remove(oCinemaDescriptor.IdCinema);
                            }
                        }
                        // With 10 cinemas, 4 running and 6 queued the count test passes yet every
                        // descriptor is skipped; when one finishes it is removed from
                        // CinemasThreads and enqueued again at the back, so cinemas take turns.
                        if (lAskToStop==false && lWaitingToReload ==false && CinemaWaiting.Count < CinemasList.Count)
                        {
                            foreach (System.Collections.DictionaryEntry oDictionaryEntry in CinemasList)
                            {
                                oCinemaDescriptor = (clsCinemaDescriptor)oDictionaryEntry.Value;
                                if (!CinemaWaiting.Contains(oCinemaDescriptor) && !CinemasThreads.ContainsKey(oCinemaDescriptor.IdCinema))
                                {
                                    CinemaWaiting.Enqueue(oCinemaDescriptor);
                                }
                            }
                        }

                        DateTime dNow = DateTime.Now;
                        lUseOptmize = false;
                        // During the 5 o'clock hour lUseOptmize is raised; while it is raised no
                        // new cinema starts, so workers drain and the cleanup runs on the first
                        // pass with CinemasThreads empty. With the loop started Monday afternoon,
                        // Tuesday's first 05:xx pass uses lOptimize; on Wednesday dLastOptimize is
                        // Tuesday, one day back, so it runs again, and once it has run the rest of
                        // that hour is skipped.
                        if (dNow.Hour == 5)
                        {
                            if (lOptimize)
                            {
                                lOptimize = false;
                                lUseOptmize = true;
                            }
                            else
                            {
                                if ((DateTime.Now.Date - dLastOptimize.Date).TotalDays > 0)
                                {
                                    lUseOptmize = true;
                                }
                            }
                        }
                        if (lUseOptmize == true && CinemasThreads.Count == 0 && lAskToStop == false && lWaitingToReload == false)
                        {
                            dLastOptimize = DateTime.Now;
                            Optimize();
                        }
                        else
                        {
                            // Starts cinemas in queue order while below nMaxThreads; a head
                            // already running is just dropped. Otherwise it is registered in
                            // CinemasThreads before StartCinema and followed by a pause of
                            // nWaitTime ms. With MAX_THREADS 4 and 10 queued, four start on this
                            // pass and the rest wait for a free slot.
                            while (CinemaWaiting.Count > 0 && lAskToStop == false && lWaitingToReload == false && CinemasThreads.Count<nMaxThreads && lUseOptmize ==false)
                            {
                                oCinemaDescriptor = (clsCinemaDescriptor)CinemaWaiting.Peek();
                                if (CinemasThreads.ContainsKey(oCinemaDescriptor.IdCinema))
                                {
                                    oCinemaDescriptor = (clsCinemaDescriptor)CinemaWaiting.Dequeue();
                                }
                                else
                                {
                                    oCinemaDescriptor = (clsCinemaDescriptor)CinemaWaiting.Dequeue();
                                    CinemasThreads.Add(oCinemaDescriptor.IdCinema, oCinemaDescriptor);
                                    clsLogger.Info("ExportCinemas: Avvio cinema " + oCinemaDescriptor.IdCinema.ToString() + " " + oCinemaDescriptor.Descr);
                                    oCinemaDescriptor.StartCinema();
                                    System.Threading.Thread.Sleep(nWaitTime);
                                }
                            }
                        }
                    }
                    else
                    {
                        // No usable configuration: wait and try again; a new load happens only
                        // after the watcher flags a change.
                        System.Threading.Thread.Sleep(nWaitTime);
                    }
                    // The loop ends only when no worker is left and a stop was requested; the stop
                    // flag alone is not enough.
                    if (CinemasThreads.Count == 0)
                    {
                        lContinue = (lAskToStop==false);
                    }
                }
                if (ConnectionHUB != null && ConnectionHUB.State == System.Data.ConnectionState.Open)
                {
                    ConnectionHUB.Close();
                }
            }
            catch (Exception exExportCinemas)
            {
                clsLogger.Error("ExportCinemas: EXCEPTION", exExportCinemas);
            }
        }
        /// <summary>
        /// Ensures the hub has RRS_TEX_NOT_EXPORTED and its unique index on
        /// ID_ORDINE_OPERAZIONE_HO, returning false on any error. A missing table is created with
        /// the columns of RRS_TESSERE, filled with its rows whose ID_ORDINE_OPERAZIONE_HO is -1,
        /// confirmed in user_tables and then given a DATA_INS column defaulting to SYSDATE. An
        /// existing table is left unchanged.
        /// </summary>
        private bool CheckTableRRS_TEX_NOT_EXPORTED()
        {
            bool lRet = false;
            try
            {
                string cSql = "select table_name from user_tables where table_name = 'RRS_TEX_NOT_EXPORTED'";
                Priradex.Data.IRecordSet oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                if(oRs.EOF)
                {
                    oRs.Close();
                    cSql = "create table RRS_TEX_NOT_EXPORTED as select * from RRS_TESSERE where ID_ORDINE_OPERAZIONE_HO = -1";
                    ConnectionHUB.ExecuteNonQuery(cSql,true);
                    cSql = "select table_name from user_tables where table_name = 'RRS_TEX_NOT_EXPORTED'";
                    oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                    lRet = (!oRs.EOF);
                    oRs.Close();
                    if (lRet)
                    {
                        cSql = "alter table RRS_TEX_NOT_EXPORTED ADD (DATA_INS DATE DEFAULT SYSDATE NOT NULL)";
                        ConnectionHUB.ExecuteNonQuery(cSql, true);
                    }
                }
                else
                {
                    oRs.Close();
                    lRet = true;
                }
                if(lRet)
                {
                    cSql = "select index_name from user_indexes where index_name = 'IDX_RRS_TEX_NO_EXPORT1'";
                    oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                    // No matching row in user_indexes means the index still has to be created.
                    bool lCreateIndex = oRs.EOF;
                    oRs.Close();
                    if(lCreateIndex)
                    {
                        cSql = "create unique index IDX_RRS_TEX_NO_EXPORT1 on RRS_TEX_NOT_EXPORTED (ID_ORDINE_OPERAZIONE_HO)";
                        ConnectionHUB.ExecuteNonQuery(cSql, true);
                    }
                }
            }
            catch
            {
                lRet = false;
            }
            return lRet;
        }
        /// <summary>
        /// Same steps as CheckTableRRS_TEX_NOT_EXPORTED, for RRS_SMART_TEX_NOT_EXPORTED copied from
        /// RRS_SMART_TESSERE and indexed by IDX_RRS_SMART_TEX_NO_EXPORT1.
        /// </summary>
        private bool CheckTableRRS_SMART_TEX_NOT_EXPORTED()
        {
            bool lRet = false;
            try
            {
                string cSql = "select table_name from user_tables where table_name = 'RRS_SMART_TEX_NOT_EXPORTED'";
                Priradex.Data.IRecordSet oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                if (oRs.EOF)
                {
                    oRs.Close();
                    cSql = "create table RRS_SMART_TEX_NOT_EXPORTED as select * from RRS_SMART_TESSERE where ID_ORDINE_OPERAZIONE_HO = -1";
                    ConnectionHUB.ExecuteNonQuery(cSql, true);
                    cSql = "select table_name from user_tables where table_name = 'RRS_SMART_TEX_NOT_EXPORTED'";
                    oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                    // The table is looked up again after the create, so DATA_INS is added only
                    // when the create actually produced it.
                    lRet = (!oRs.EOF);
                    oRs.Close();
                    if (lRet)
                    {
                        cSql = "alter table RRS_SMART_TEX_NOT_EXPORTED ADD (DATA_INS DATE DEFAULT SYSDATE NOT NULL)";
                        ConnectionHUB.ExecuteNonQuery(cSql, true);
                    }
                }
                else
                {
                    oRs.Close();
                    lRet = true;
                }
                if (lRet)
                {
                    cSql = "select index_name from user_indexes where index_name = 'IDX_RRS_SMART_TEX_NO_EXPORT1'";
                    oRs = (Priradex.Data.IRecordSet)ConnectionHUB.ExecuteQuery(cSql);
                    bool lCreateIndex = oRs.EOF;
                    oRs.Close();
                    if (lCreateIndex)
                    {
                        cSql = "create unique index IDX_RRS_SMART_TEX_NO_EXPORT1 on RRS_SMART_TEX_NOT_EXPORTED (ID_ORDINE_OPERAZIONE_HO)";
                        ConnectionHUB.ExecuteNonQuery(cSql, true);
                    }
                }
            }
            catch
            {
                lRet = false;
            }
            return lRet;
        }
    }
}

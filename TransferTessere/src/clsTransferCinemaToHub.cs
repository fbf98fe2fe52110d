/*
 * Copies pending rows of RS_SMART_TESSERE and RS_TESSERE, one row per pass, from the local CINEMA
 * Oracle database to the same tables on the HUB database. Each row is deleted locally only after
 * its HUB insert has succeeded. Export loops until RequestToStop: it reloads the ini settings when
 * flagged, checks or rebuilds both connections through CheckConnection, picks the row with the
 * lowest ID_ORDINE_OPERAZIONE through GetDataToExport, then inserts and deletes inside one
 * transaction per database. A FileSystemWatcher on the ini file either flags a reload for the
 * running loop or reloads at once when the loop is idle.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.IO;
using Priradex.Data.oracle;
using Priradex.Data;
using System.Threading;

namespace TransferTessere
{
    public class clsTransferCinemaToHub
    {
        private IConnection ConnectionCINEMA = null;
        private IConnection ConnectionHUB = null;
        /// <summary>
        /// Set by RequestToStop and cleared when Export starts. The loop tests it at the top of
        /// each pass and before sleeping, so a pass already under way always finishes first.
        /// </summary>
        private bool lAskToStop = false;
        /// <summary>
        /// True from the start of Export until after CloseConnections at its end.
        /// CaptureFileIniChange reads it through Working to choose between an immediate reload and
        /// a deferred one.
        /// </summary>
        private bool lWorking = false;
        /// <summary>
        /// Starts true so that the first pass of Export loads the configuration before it touches
        /// either database. It is set again by a file change during a run, or after a pass with a
        /// bad configuration.
        /// </summary>
        private bool lWaitingToReload = true;
        /// <summary>
        /// Result of the last LoadConfigurazione. While it is false, Export skips all database work
        /// and only sleeps and retries.
        /// </summary>
        private bool lCanExecute = false;
        /// <summary>
        /// Recreated by each successful LoadConfigurazione and disposed by RemoveHandlers. At most
        /// one watcher raises events at a time.
        /// </summary>
        private FileSystemWatcher oFileConfigWatcher = null;
        private FileSystemEventHandler oFileConfigEventHandler = null;
        private string cFileConfig = "";

        /// <summary>
        /// Pause in milliseconds between passes that exported nothing or failed. LoadConfigurazione
        /// resets it to 2000 and then lets WAIT_TIME override it.
        /// </summary>
        private int WaitTime = 5000;

        private string cUserCinema = "";
        private string cPasswordCinema = "";
        private string cDataSourceCinema = "";

        private string cUserHub = "";
        private string cPasswordHub = "";
        private string cDataSourceHub = "";



        public clsTransferCinemaToHub()
        {
        }

        /// <summary>
        /// Returns true only when Connection is open and answers a SYSDATE query with a non-null
        /// value. The connection is passed by ref so that a failed check can replace the caller's
        /// field with null. The next call then builds a fresh CConnectionOracle from the
        /// credentials instead of reusing a broken object. A healthy connection is reused as is,
        /// with one extra query per call.
        /// </summary>
        public static bool CheckConnection(ref IConnection Connection, string User, string Password, string DataSource)
        {
            bool ret = false;

            clsLogger.Debug("CheckConnection INIZIO User = " + User + " DataSource = " + DataSource);
            try
            {
                // Se esiste gia' la connessione faccio solo un check 
                //     La creo solo se Connection = null gia'
                if (Connection == null)
                {
                    clsLogger.Debug("CheckConnectionI Costruttore connessione");
                    // The connection string is built only here, so later credential changes from a
                    // configuration reload reach an existing connection only after a failed check
                    // has set it to null.
                    Connection = new CConnectionOracle();
                    Connection.ConnectionString = "user=" + User +
                                                ";password=" + Password +
                                                ";data source=" + DataSource +
                                                ";";
                }

                // Se la connessione c'e' e non e' aperta, la apro.
                if (Connection != null && Connection.State != System.Data.ConnectionState.Open)
                {
                    try
                    {
                        clsLogger.Debug("CheckConnection Apertura connessione");
                        // A failed Open is only logged. The state test below then treats the
                        // connection as unusable, and ret stays false.
                        Connection.Open();
                    }
                    catch (Exception exOpen)
                    {
                        // Se non riesco ad aprire la connessione lascio perdere
                        clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exOpen", exOpen);
                    }
                }

                // SE la connessione c'e' ed e' aperta, 
                //    Provo a prelevare l'orario di Sistema...
                //    Se il test fallisce, chiudo la connessione e metto null
                if (Connection != null &&
                    Connection.State == System.Data.ConnectionState.Open)
                {
                    try
                    {
                        string query = "";
                        IRecordSet RS;

                        query = "select SYSDATE as DATA_SISTEMA from dual";
                        RS = (IRecordSet)Connection.ExecuteQuery(query);
                        // Success needs at least one row and a non-null DATA_SISTEMA. An empty
                        // result or a null value counts as a failed connection.
                        ret = !RS.EOF && !RS.Fields("DATA_SISTEMA").IsNull;
                        if (!ret)
                        {
                            clsLogger.Warn("CheckConnection richiesta sysdate NULLO");
                        }
                        RS.Close();
                    }
                    catch (Exception exGetSysdate)
                    {
                        clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exGetSysdate", exGetSysdate);
                        ret = false;
                    }
                }
                else
                {
                    if (Connection != null)
                    {
                        clsLogger.Warn("CheckConnection Apertura connessione fallita");
                    }
                }
            }
            catch (Exception ex)
            {
                // Ogni altro errore ritorno insuccesso.
                ret = false;
                clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exCheckConnection", ex);
            }

            // Se non va a buon fine chiudo e mando in null la connessione
            //   Lo faccio qua poiche' in caso di diversi errori di sopra, migliora comunque
            //    il sistema.
            if (!ret)
            {
                try
                {
                    // When Connection is already null here, Close throws and the empty catch
                    // swallows it. Either way the caller ends up with null.
                    Connection.Close();
                }
                catch { }
                Connection = null;
            }

            // Se il test di connessione fallisce, restituisco connessione a null
            clsLogger.Debug("CheckConnection FINE lRet = " + ret.ToString());
            return ret;

        }
        
        /// <summary>
        /// Checks or reopens the local database connection with the credentials from the last
        /// configuration load.
        /// </summary>
        public bool CheckConnectionCINEMA()
        {
            return CheckConnection(ref ConnectionCINEMA, this.cUserCinema, this.cPasswordCinema, this.cDataSourceCinema);
        }

        /// <summary>
        /// Same check for the HUB connection, kept in its own field so that the two databases fail
        /// and recover independently.
        /// </summary>
        public bool CheckConnectionHUB()
        {
            return CheckConnection(ref ConnectionHUB, this.cUserHub, this.cPasswordHub,this.cDataSourceHub);
        }

        /// <summary>
        /// Each connection is closed in its own try, so an error on CINEMA does not prevent HUB
        /// from being closed. Both fields end up null, and the next CheckConnection builds new
        /// connection objects.
        /// </summary>
        public void CloseConnections()
        {
            try
            {
                if (ConnectionCINEMA != null &&
                    ConnectionCINEMA.State == System.Data.ConnectionState.Open)
                {
                    ConnectionCINEMA.Close();
                }
                ConnectionCINEMA = null;
            }
            catch { }

            try
            {
                if (ConnectionHUB != null &&
                    ConnectionHUB.State == System.Data.ConnectionState.Open)
                {
                    ConnectionHUB.Close();
                }
                ConnectionHUB = null;
            }
            catch { }
        }

        /// <summary>
        /// Rereads TransferCinemaToHub.ini from the executable's folder into the credential fields
        /// and WaitTime. It returns true only if both that file and tnsnames.ora exist in the same
        /// folder. Defaults are applied first, so a key missing from the file keeps its default
        /// rather than the previous value. Any exception is logged and not thrown.
        /// </summary>
        public bool LoadConfigurazione()
        {
            bool lret = false;

            clsLogger.Info("LoadConfigurazione BEGIN");
            try
            {
                // The old watcher is removed before reloading so that repeated reloads never stack
                // several watchers on the same file.
                RemoveHandlers();

                // Cleared at the start, so a change that arrives during the load sets the flag
                // again and causes one more reload.
                lWaitingToReload = false;

                this.cUserCinema = "cinema";
                this.cPasswordCinema = "cinema";
                this.cDataSourceCinema = "cinema";
                this.cUserHub = "cinema";
                this.cPasswordHub = "cinema";
                this.cDataSourceHub = "inet";
                this.WaitTime = 2000;

                // The folder is obtained by removing the entry module's file name from the
                // assembly path. It keeps its trailing separator so that file names can be
                // appended directly.
                string cDirEseguibile = System.Reflection.Assembly.GetEntryAssembly().Location.Replace(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.Name, "");
                string cFileConfig = cDirEseguibile + "TransferCinemaToHub.ini";
                this.cFileConfig = cFileConfig;
                lret = File.Exists(cFileConfig);

                if (lret)
                {
                    string[] rows = File.ReadAllLines(cFileConfig);
                    string cvar, cval;
                    string[] data;

                    foreach (string row in rows)
                    {
                        // Blank lines, lines beginning with '#' and lines without '=' are skipped.
                        // A '#' that follows leading spaces does not mark a comment.
                        if (row.Trim() != "" && !row.StartsWith("#") && row.Contains("="))
                        {
                            cvar = "";
                            cval = "";
                            // Only the first two pieces of the split are used. Key and value are
                            // taken untrimmed, so "USER_HUB = x" does not match any case below.
                            data = row.Split('=');
                            cvar = data[0];
                            cval = data[1];

                            // The key match is exact and case-sensitive. Unknown keys are ignored
                            // without a warning.
                            switch (cvar)
                            {
                                case "WAIT_TIME":
                                    try
                                    {
                                        // A value that does not parse, for example "2s", falls
                                        // back to 2000 ms rather than failing the whole load.
                                        this.WaitTime = int.Parse(cval);
                                    }
                                    catch
                                    {
                                        this.WaitTime = 2000;
                                    }
                                    clsLogger.Info("LoadConfigurazione WaitTime = " + this.WaitTime.ToString());
                                    break;
                                case "USER_CINEMA":
                                    this.cUserCinema = cval;
                                    clsLogger.Info("LoadConfigurazione UserCinema = " + this.cUserCinema);
                                    break;
                                case "PASSWORD_CINEMA":
                                    this.cPasswordCinema = cval;
                                    // Passwords are logged masked while the other settings are
                                    // logged in full.
                                    clsLogger.Info("LoadConfigurazione PasswordCinema = ********");
                                    break;
                                case "DATASOURCE_CINEMA":
                                    this.cDataSourceCinema = cval;
                                    clsLogger.Info("LoadConfigurazione DataSourceCinema = " + this.cDataSourceCinema);
                                    break;
                                case "USER_HUB":
                                    this.cUserHub = cval;
                                    clsLogger.Info("LoadConfigurazione UserHub = " + this.cUserHub);
                                    break;
                                case "PASSWORD_HUB":
                                    this.cPasswordHub = cval;
                                    clsLogger.Info("LoadConfigurazione PasswordHub = ********");
                                    break;
                                case "DATASOURCE_HUB":
                                    this.cDataSourceHub = cval;
                                    clsLogger.Info("LoadConfigurazione DataSourceHub = " + this.cDataSourceHub);
                                    break;
                            }

                        }
                    }
                }
                else
                {
                    clsLogger.Warn("LoadConfigurazione ERROR Impossibile trovare il file di configurazione " + cFileConfig);
                }

                // tnsnames.ora is checked only when the ini file exists. A missing ini file
                // therefore produces only the first warning.
                if (lret)
                {
                    string tnsnames = cDirEseguibile + "tnsnames.ora";
                    lret = File.Exists(tnsnames);
                    if (!lret)
                    {
                        clsLogger.Warn("LoadConfigurazione ERROR Impossibile trovare il file tnsnames.ora " + tnsnames);
                    }
                }

                if (lret)
                {
                    // The watcher is reinstalled only on success. After a failed load, no file
                    // events arrive, and Export retries the load on its own after WaitTime.
                    AddHandlers();
                }
            }
            catch (Exception ex)
            {
                clsLogger.Warn("LoadConfigurazione ERROR exLoadConfigurazione", ex);
            }

            clsLogger.Info("LoadConfigurazione END Ret = " + lret.ToString());
            return lret;
        }

        public void AddHandlers()
        {
            // Uses the same folder as LoadConfigurazione, without the trailing backslash that the
            // FileSystemWatcher constructor path is given here.
            string cDirEseguibile = System.Reflection.Assembly.GetEntryAssembly().Location.Replace(System.Reflection.Assembly.GetEntryAssembly().ManifestModule.Name, "");
            string cFileWatch = "TransferCinemaToHub.ini";

            if (cDirEseguibile.EndsWith("\\"))
            {
                cDirEseguibile = cDirEseguibile.Substring(0, cDirEseguibile.Length - 1);
            }
            this.oFileConfigWatcher = new FileSystemWatcher(cDirEseguibile, cFileWatch);
            this.oFileConfigEventHandler = new FileSystemEventHandler(CaptureFileIniChange);
            // Created and Changed share one handler, so saving or recreating the ini file both
            // lead to a reload. Deletion and rename are not watched.
            this.oFileConfigWatcher.Created += this.oFileConfigEventHandler;
            this.oFileConfigWatcher.Changed += this.oFileConfigEventHandler;
            // Events are raised on a thread-pool thread, not on the thread that runs Export.
            this.oFileConfigWatcher.EnableRaisingEvents = true;
        }

        /// <summary>
        /// Events are disabled before the handlers are detached and the watcher is disposed, so no
        /// event arrives while the watcher is being torn down. Calling it with no watcher does
        /// nothing.
        /// </summary>
        public void RemoveHandlers()
        {
            if (this.oFileConfigWatcher != null)
            {
                this.oFileConfigWatcher.EnableRaisingEvents = false;
                if (this.oFileConfigEventHandler != null)
                {
                    this.oFileConfigWatcher.Created -= this.oFileConfigEventHandler;
                    this.oFileConfigWatcher.Changed -= this.oFileConfigEventHandler;
                }
                this.oFileConfigWatcher.Dispose();
                this.oFileConfigEventHandler = null;
            }
        }

        /// <summary>
        /// While Export is running, the reload is deferred to the top of its next pass by setting
        /// lWaitingToReload, so settings never change halfway through a transfer. When idle, the
        /// configuration is reloaded at once on the watcher thread.
        /// </summary>
        private void CaptureFileIniChange(object sender, FileSystemEventArgs e)
        {
            clsLogger.Info("FileIniChange BEGIN");
            if (Working)
            {
                clsLogger.Info("FileIniChange Working...");
                this.lWaitingToReload = true;
            }
            else
            {
                this.lCanExecute = LoadConfigurazione();
            }
            clsLogger.Info("FileIniChange END");
        }

        /// <summary>
        /// Only sets the flag. Export ends after its current pass and any sleep already begun. The
        /// caller must poll Working to learn when the connections have been closed.
        /// </summary>
        public void RequestToStop()
        {
            clsLogger.Info("RequestToStop");
            lAskToStop = true;
        }

        /// <summary>
        /// Chooses the single oldest pending row across both local tables, returns it as an open
        /// recordset, and reports through TypeRecord which table it came from. It returns null with
        /// Indefinito when neither table has a candidate, and null on any exception. TypeRecord may
        /// already be set when that exception is thrown, so callers must test RS for null. The
        /// caller owns the returned recordset and must close it.
        /// </summary>
        public IRecordSet GetDataToExport(ref EnumTypeRecord TypeRecord)
        {
            clsLogger.Debug("GetDataToExport START");

            IRecordSet RS = null;
            IRecordSet RSABB = null;
            IRecordSet RSRAT = null;

            string query = "";
            // Reset first so that every exit path, including the empty case, leaves a defined
            // type.
            TypeRecord = EnumTypeRecord.Indefinito;
            try
            {
                int IdOrdineOperazioneRS_SMART_TESSERE = -1;
                int IdOrdineOperazioneRS_TESSERE = -1;

                // Only RS_SMART_TESSERE rows with STATO = 1 are candidates. MIN returns one row
                // holding NULL when none match, which the IsNull test turns into -1.
                query = "select MIN(ID_ORDINE_OPERAZIONE) as ID_ORDINE_OPERAZIONE from RS_SMART_TESSERE where STATO = 1";
                clsLogger.Debug("GetDataToExport QUERY RS_SMART_TESSERE = " + query);
                RSABB = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                if (!RSABB.EOF && !RSABB.Fields("id_ordine_operazione").IsNull)
                {   
                    IdOrdineOperazioneRS_SMART_TESSERE = int.Parse(RSABB.Fields("id_ordine_operazione").Value.ToString());
                }
                RSABB.Close();

                // RS_TESSERE has no status filter, so every row in it is pending.
                query = "select MIN(ID_ORDINE_OPERAZIONE) as ID_ORDINE_OPERAZIONE from RS_TESSERE";
                clsLogger.Debug("GetDataToExport QUERY RS_TESSERE = " + query);
                RSRAT = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                if (!RSRAT.EOF && !RSRAT.Fields("id_ordine_operazione").IsNull)
                {
                    IdOrdineOperazioneRS_TESSERE = int.Parse(RSRAT.Fields("id_ordine_operazione").Value.ToString());
                }
                RSRAT.Close();

                clsLogger.Debug("GetDataToExport IdOrdineOperazioneRS_SMART_TESSERE = " + IdOrdineOperazioneRS_SMART_TESSERE.ToString() +
                                " IdOrdineOperazioneRS_TESSERE = " + IdOrdineOperazioneRS_TESSERE.ToString());

                // Here -1 means the table has no candidate. The four branches cover every
                // combination of the two minima.
                if (IdOrdineOperazioneRS_SMART_TESSERE == -1 &&
                    IdOrdineOperazioneRS_TESSERE == -1)
                {
                    RS = null;
                    TypeRecord = EnumTypeRecord.Indefinito;
                    clsLogger.Debug("GetDataToExport TypeRecord = " + TypeRecord);

                }
                else if (
                    IdOrdineOperazioneRS_SMART_TESSERE != -1 &&
                    IdOrdineOperazioneRS_TESSERE == -1)
                {
                    TypeRecord = EnumTypeRecord.Abbonamento;
                    // The filter is on ID_ORDINE_OPERAZIONE alone, so if several rows share that
                    // value, all of them are returned. Export then transfers only the current row.
                    query = "select * from RS_SMART_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazioneRS_SMART_TESSERE.ToString();
                    RS = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                    if (!RS.EOF)
                    {
                        clsLogger.Info("GetDataToExport Abbonamento IDTEX = " + RS.Fields("idtex").Value.ToString() +
                                                          " PIN = " + RS.Fields("pin").Value.ToString() +
                                                          " COD.ABB = " + RS.Fields("codice_abbonamento").Value.ToString());

                    }
                    clsLogger.Info("GetDataToExport TypeRecord = " + TypeRecord.ToString() + " trovate " + RS.RecordCount.ToString() + " righe");
                }
                else if (
                    IdOrdineOperazioneRS_SMART_TESSERE == -1 &&
                    IdOrdineOperazioneRS_TESSERE != -1)
                {
                    TypeRecord = EnumTypeRecord.Rateo;
                    query = "select * from RS_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazioneRS_TESSERE.ToString();
                    RS = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                    if (!RS.EOF)
                    {
                        clsLogger.Info("GetDataToExport Rateo IDTEX = " + RS.Fields("idtex").Value.ToString() +
                                                          " PIN = " + RS.Fields("pin").Value.ToString() +
                                                          " VAL = " + RS.Fields("val").Value.ToString());
                    }
                    clsLogger.Info("GetDataToExport TypeRecord = " + TypeRecord.ToString() + " trovate " + RS.RecordCount.ToString() + " righe");
                }
                else if (
                    IdOrdineOperazioneRS_SMART_TESSERE != -1 &&
                    IdOrdineOperazioneRS_TESSERE != -1)
                {
                    // The strictly smaller id wins and a tie goes to RS_TESSERE. For example,
                    // minima of 12 and 9 select the RS_TESSERE row 9, and minima of 7 and 7 also
                    // select RS_TESSERE.
                    if (IdOrdineOperazioneRS_SMART_TESSERE < IdOrdineOperazioneRS_TESSERE)
                    {
                        TypeRecord = EnumTypeRecord.Abbonamento;
                        query = "select * from RS_SMART_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazioneRS_SMART_TESSERE.ToString();
                        RS = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                        if (!RS.EOF)
                        {
                            clsLogger.Info("GetDataToExport Abbonamento IDTEX = " + RS.Fields("idtex").Value.ToString() +
                                                              " PIN = " + RS.Fields("pin").Value.ToString() +
                                                              " COD.ABB = " + RS.Fields("codice_abbonamento").Value.ToString());

                        }
                    }
                    else
                    {
                        TypeRecord = EnumTypeRecord.Rateo;
                        query = "select * from RS_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazioneRS_TESSERE.ToString();
                        RS = (IRecordSet)ConnectionCINEMA.ExecuteQuery(query);
                        if (!RS.EOF)
                        {
                            clsLogger.Info("GetDataToExport Rateo IDTEX = " + RS.Fields("idtex").Value.ToString() +
                                                              " PIN = " + RS.Fields("pin").Value.ToString() +
                                                              " VAL = " + RS.Fields("val").Value.ToString());
                        }
                    }
                    clsLogger.Info("GetDataToExport TypeRecord = " + TypeRecord.ToString() + " trovate " + RS.RecordCount.ToString() + " righe");

                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed. Export sees null and treats the pass as
                // having nothing to export.
                clsLogger.Error("GetDataToExport exGetDataToExport", ex);
                RS = null;
            }
            clsLogger.Debug("GetDataToExport END");
            return RS;
        }




        /// <summary>
        /// Builds an Oracle to_date expression with zero-padded fields, so the result does not
        /// depend on the session's date format. A time of 9:05:03 becomes "09.05.03" matched by
        /// HH24.MI.SS.
        /// </summary>
        private string GetDateToOracle(DateTime dDate)
        {
            return "to_date('" + 
                dDate.Day.ToString("00") + "-" +
                dDate.Month.ToString("00") + "-" +
                dDate.Year.ToString("0000") + " " +
                dDate.Hour.ToString("00") + "." +
                dDate.Minute.ToString("00") + "." +
                dDate.Second.ToString("00") + "','DD-MM-YYYY HH24.MI.SS')";
        }

        /// <summary>
        /// Blocks its calling thread until RequestToStop. Each pass moves at most one row. When a
        /// row is moved successfully, the next pass starts without waiting, so a backlog drains at
        /// full speed. Empty passes, connection failures and failed transfers wait WaitTime.
        /// Connections stay open between passes and are closed only when the loop ends.
        /// </summary>
        public void Export()
        {
            bool lRet = false;
            bool lErrorOccurred = false;
            IRecordSet RS = null;
            string cSql = "";
            EnumTypeRecord TypeRecord;
            int IdOrdineOperazione = 0;

            int rows;
            int ErrorCounter = 0;

            int ErrorCounterCINEMA = 0;
            int ErrorCounterHUB = 0;

            clsLogger.Info("Export BEGIN");

            // lAskToStop is cleared here, so a RequestToStop issued before Export starts has no
            // effect.
            lWorking = true;
            lAskToStop = false;
            while (!lAskToStop)
            {
                if (lWaitingToReload)
                {
                    // The reload happens only between passes, never during a transfer.
                    lCanExecute = LoadConfigurazione();
                }

                if (lCanExecute)
                {
                    // Reset on every pass. Only a pass that completes both the HUB insert and the
                    // CINEMA delete leaves it false and skips the sleep.
                    lErrorOccurred = false;

                    // 1) Connessione a CINEMA
                    if (CheckConnectionCINEMA())
                    {
                        // The failure counter counts consecutive failures only, so one good
                        // connection resets it.
                        ErrorCounterCINEMA = 0;

                        // 2) Connessione a HUB
                        if (CheckConnectionHUB())
                        {
                            ErrorCounterHUB = 0;

                            // 2) Controllo se ci sono dati da esportare.
                            TypeRecord = EnumTypeRecord.Indefinito;
                            // This reads the row from CINEMA only. Nothing is locked or marked, so
                            // the row stays in place until the delete below succeeds.
                            RS = GetDataToExport(ref TypeRecord);

                            // Se ci sono dati da esportare
                            if (RS != null && !RS.EOF && TypeRecord != EnumTypeRecord.Indefinito)
                            {
                                lRet = false;
                                // The id is kept for the local delete, because RS is closed before
                                // the next pass.
                                IdOrdineOperazione = int.Parse(RS.Fields("id_ordine_operazione").Value.ToString());

                                clsLogger.Info("Export IdOrdineOperazione = " + IdOrdineOperazione.ToString() + " IdCinema = " + RS.Fields("idcinema").Value.ToString());

                                // 3) Scrivo su HUB nelle tabelle di spazio
                                ConnectionHUB.BeginTransaction();
                                // The HUB transaction is opened before the insert so that a failed
                                // local delete can still undo the insert.
                                try
                                {

                                    if (TypeRecord == EnumTypeRecord.Abbonamento)
                                    {
                                        // The column list mirrors the local RS_SMART_TESSERE
                                        // columns. Values are written as SQL literals built from
                                        // the field strings.
                                        cSql = "insert into RS_SMART_TESSERE ";
                                        cSql += " (";
                                        cSql += " ID_ORDINE_OPERAZIONE,";
                                        cSql += " IDCINEMA,";
                                        cSql += " VENDUTO_ANNULLATO,";
                                        cSql += " IDVEND,";
                                        cSql += " IDTEX,";
                                        cSql += " PIN,";
                                        cSql += " TIPO_TURNO,";
                                        cSql += " NUMERO_EVENTI,";
                                        cSql += " VALIDITA,";
                                        cSql += " CODICE_ABBONAMENTO,";
                                        cSql += " NUM_PROG_ABB,";
                                        cSql += " RATEO,";
                                        cSql += " IVA_RATEO,";
                                        cSql += " RATEO_IMP_INTR,";
                                        cSql += " CAUSALE_OR,";
                                        cSql += " CORRISPETTIVOTITOLO,";
                                        cSql += " CORRISPETTIVOPREVENDITA,";
                                        cSql += " IVATITOLO,";
                                        cSql += " IVAPREVENDITA,";
                                        cSql += " TIPO_TITOLO,";
                                        cSql += " DATA_EMI,";
                                        cSql += " CF_ORGANIZZATORE,";
                                        cSql += " TIPO_IVA,";
                                        cSql += " NOMEPRE";
                                        cSql += " ) values (";
                                        cSql += RS.Fields("id_ordine_operazione").Value.ToString() + ",";
                                        cSql += RS.Fields("idcinema").Value.ToString() + ",";
                                        // Text fields have single quotes doubled, so a value such
                                        // as O'Neil is written as 'O''Neil'.
                                        cSql += "'" + RS.Fields("venduto_annullato").Value.ToString().Replace("'", "''") + "',";
                                        cSql += RS.Fields("idvend").Value.ToString() + ",";
                                        cSql += RS.Fields("idtex").Value.ToString() + ",";
                                        cSql += RS.Fields("pin").Value.ToString() + ",";
                                        cSql += "'" + RS.Fields("tipo_turno").Value.ToString().Replace("'", "''") + "',";
                                        cSql += RS.Fields("numero_eventi").Value.ToString() + ",";
                                        // The date is parsed back from its string form and
                                        // rendered through GetDateToOracle. A null or unparsable
                                        // value throws and is handled by the HUB rollback below.
                                        cSql += GetDateToOracle(DateTime.Parse(RS.Fields("validita").Value.ToString())) + ",";
                                        cSql += "'" + RS.Fields("codice_abbonamento").Value.ToString().Replace("'", "''") + "',";
                                        cSql += RS.Fields("num_prog_abb").Value.ToString() + ",";
                                        // Decimal separators are turned into dots, so a value
                                        // rendered as "12,50" under a comma-decimal culture
                                        // becomes 12.50 in SQL.
                                        cSql += RS.Fields("rateo").Value.ToString().Replace(",", ".") + ",";
                                        cSql += RS.Fields("iva_rateo").Value.ToString().Replace(",", ".") + ",";
                                        cSql += RS.Fields("rateo_imp_intr").Value.ToString().Replace(",", ".") + ",";
                                        cSql += "'" + RS.Fields("causale_or").Value.ToString().Replace("'", "''") + "',";
                                        cSql += RS.Fields("corrispettivotitolo").Value.ToString().Replace(",", ".") + ",";
                                        cSql += RS.Fields("corrispettivoprevendita").Value.ToString().Replace(",", ".") + ",";
                                        cSql += RS.Fields("ivatitolo").Value.ToString().Replace(",", ".") + ",";
                                        cSql += RS.Fields("ivaprevendita").Value.ToString().Replace(",", ".") + ",";
                                        cSql += "'" + RS.Fields("tipo_titolo").Value.ToString().Replace("'", "''") + "',";
                                        cSql += GetDateToOracle(DateTime.Parse(RS.Fields("data_emi").Value.ToString())) + ",";
                                        cSql += "'" + RS.Fields("cf_organizzatore").Value.ToString().Replace("'", "''") + "',";
                                        cSql += "'" + RS.Fields("tipo_iva").Value.ToString().Replace("'", "''") + "',";
                                        cSql += "'" + RS.Fields("nomepre").Value.ToString().Replace("'", "''") + "'";
                                        cSql += ")";
                                        clsLogger.Info("Export inserimento abbonamento " + cSql);
                                        rows = ConnectionHUB.ExecuteNonQuery(cSql, false);
                                        // Exactly one inserted row counts as success. Any other
                                        // count leads to the HUB rollback below, and the local row
                                        // is kept.
                                        lRet = rows == 1;
                                        if (!lRet)
                                        {
                                            clsLogger.Warn("Export ERROR inserite " + rows.ToString() + " righe.");
                                        }
                                        else
                                        {
                                            clsLogger.Info("Export inserita " + rows.ToString() + " riga.");
                                        }
                                    }
                                    else if (TypeRecord == EnumTypeRecord.Rateo)
                                    {
                                        // Shorter insert for RS_TESSERE that carries only the
                                        // identifying columns and VAL.
                                        cSql = "insert into RS_TESSERE";
                                        cSql += "(";
                                        cSql += " ID_ORDINE_OPERAZIONE,";
                                        cSql += " IDCINEMA,";
                                        cSql += " VENDUTO_ANNULLATO,";
                                        cSql += " IDTEX,";
                                        cSql += " PIN,";
                                        cSql += " VAL";
                                        cSql += ")";
                                        cSql += " values ";
                                        cSql += "(";
                                        cSql += RS.Fields("id_ordine_operazione").Value.ToString() + ",";
                                        cSql += RS.Fields("idcinema").Value.ToString() + ",";
                                        cSql += "'" + RS.Fields("venduto_annullato").Value.ToString().Replace("'", "''") + "',";
                                        cSql += RS.Fields("idtex").Value.ToString() + ",";
                                        cSql += RS.Fields("pin").Value.ToString() + ",";
                                        cSql += RS.Fields("val").Value.ToString();
                                        cSql += ")";
                                        clsLogger.Info("Export inserimento rateo " + cSql);
                                        rows = ConnectionHUB.ExecuteNonQuery(cSql, false);
                                        lRet = rows == 1;
                                        if (!lRet)
                                        {
                                            clsLogger.Warn("Export ERROR inserite " + rows.ToString() + " righe.");
                                        }
                                        else
                                        {
                                            clsLogger.Info("Export inserita " + rows.ToString() + " riga.");
                                        }

                                    }

                                    // 4) Cancello dalla tabella su CINEMA
                                    //    Se il record e' stato inserito su HUB
                                    if (lRet)
                                    {
                                        // The CINEMA transaction is nested inside the open HUB
                                        // transaction, so the insert and the delete are committed
                                        // or rolled back together.
                                        ConnectionCINEMA.BeginTransaction();
                                        try
                                        {


                                            if (TypeRecord == EnumTypeRecord.Abbonamento)
                                            {
                                                cSql = "delete from CINEMA.RS_SMART_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazione.ToString();
                                                clsLogger.Info("Export eliminazione abbonamento da Cinema " + cSql);
                                                rows = ConnectionCINEMA.ExecuteNonQuery(cSql, false);
                                                // The delete must remove exactly one row. If several
                                                // local rows share the id, the count differs, and
                                                // both sides are rolled back.
                                                lRet = rows == 1;
                                                if (!lRet)
                                                {
                                                    clsLogger.Warn("Export ERROR Eliminate " + rows.ToString() + " righe.");
                                                }
                                                else
                                                {
                                                    clsLogger.Info("Export Eliminata " + rows.ToString() + " riga.");
                                                }
                                            }
                                            else if (TypeRecord == EnumTypeRecord.Rateo)
                                            {
                                                cSql = "delete from CINEMA.RS_TESSERE where ID_ORDINE_OPERAZIONE = " + IdOrdineOperazione.ToString();
                                                clsLogger.Info("Export eliminazione rateo da Cinema " + cSql);
                                                rows = ConnectionCINEMA.ExecuteNonQuery(cSql, false);
                                                lRet = rows == 1;
                                                if (!lRet)
                                                {
                                                    clsLogger.Warn("Export ERROR Eliminate " + rows.ToString() + " righe.");
                                                }
                                                else
                                                {
                                                    clsLogger.Info("Export Eliminata " + rows.ToString() + " riga.");
                                                }
                                            }


                                            clsLogger.Info("Operazione terminata lRet = " + lRet.ToString());

                                            // 5.1) Chiudo la transazione SE l'inserimento sulla tabella di HUB e 
                                            //      l'eliminazione dalla tabella CINEMA sono riuscite.
                                            if (lRet)
                                            {
                                                // HUB is committed first. If that commit fails, the
                                                // catch below rolls CINEMA back and the record stays
                                                // local for the next pass.
                                                ConnectionHUB.EndTransaction();
                                                // Reached only when both statements touched exactly
                                                // one row.
                                                ConnectionCINEMA.EndTransaction();
                                            }
                                            else
                                            {
                                                // When the delete count is wrong, CINEMA is rolled
                                                // back first and then HUB, so the row stays local
                                                // and is absent from HUB.
                                                clsLogger.Warn("Export RollBack CINEMA e HUB");
                                                ConnectionCINEMA.RollBack();
                                                ConnectionHUB.RollBack();
                                            }
                                        }
                                        catch (Exception exWriteToCINEMA)
                                        {
                                            // 5.2) Faccio RollBack
                                            clsLogger.Warn("Export RollBack CINEMA e HUB");
                                            // Any exception during the delete or the commits rolls
                                            // back both sides. lRet may still be true here, in
                                            // which case no wait follows.
                                            ConnectionCINEMA.RollBack();
                                            ConnectionHUB.RollBack();
                                            clsLogger.Error("Export ERROR query = " + cSql + " exWriteToCINEMA", exWriteToCINEMA);
                                        }
                                    }
                                    else
                                    {
                                        // SE l'inserimento sulla tabella di HUB non e' riuscito chiudo la transazione altrimenti
                                        //    Potrebbe non chiudersi proprio per l'errore avvenuto che ha reso lRet = falso. 
                                        //    Quindi chiudere anche qui
                                        clsLogger.Warn("Export RollBack HUB");
                                        // Reached when the insert count was not 1. Only HUB has an
                                        // open transaction at this point.
                                        clsLogger.Warn("Export ERROR Nessun record aggiunto " + cSql);
                                        ConnectionHUB.RollBack();
                                    }

                                }
                                catch (Exception exWriteToHUB)
                                {
                                    // The insert or the SQL building threw. Only the HUB
                                    // transaction exists, so only HUB is rolled back, and lRet
                                    // keeps its last value.
                                    clsLogger.Warn("Export RollBack HUB");
                                    ConnectionHUB.RollBack();
                                    clsLogger.Error("Export ERROR query = " + cSql + " exWriteToHUB", exWriteToHUB);

                                }
                                // The recordset is closed on every path after a transfer attempt,
                                // whether it succeeded or failed.
                                RS.Close();
                                RS = null;
                                // A failed transfer makes this pass sleep. The same row is picked
                                // again on the next pass.
                                if (!lRet)
                                {
                                    // Se si e' verificato un errore alzo il flag
                                    lErrorOccurred = true;
                                }
                            }
                            else
                            {
                                // Se non ci sono dati da esportare chiudo la tabella
                                if (RS != null)
                                {
                                    // RS may be a non-null empty recordset. It is closed here so
                                    // that it is not left open.
                                    RS.Close();
                                }
                                // alzo il flag che mi permetterà di saltare l'attesa
                                lErrorOccurred = true;
                            }
                        }
                        else
                        {
                            // Se NON riesco a connettermi a hub alzo il flag che mi permetterà di saltare l'attesa
                            lErrorOccurred = true;
                            // A warning is logged on every tenth consecutive HUB failure and the
                            // count then restarts. With a WaitTime of 2000 ms, that is about one
                            // warning every 20 seconds plus the connection attempts.
                            ErrorCounterHUB++;
                            if (ErrorCounterHUB >= 10)
                            {
                                ErrorCounterHUB = 0;
                                clsLogger.Warn("Export ERROR Mancata connessione al database remoto CENTRALE");
                            }
                        }
                    }
                    else
                    {
                        // Se NON riesco a connettermi a cinema alzo il flag che mi permetterà di saltare l'attesa
                        lErrorOccurred = true;
                        // Same throttling for the local database. When CINEMA is down, HUB is not
                        // checked at all during that pass.
                        ErrorCounterCINEMA++;
                        if (ErrorCounterCINEMA >= 10)
                        {
                            ErrorCounterCINEMA = 0;
                            clsLogger.Warn("Export ERROR Mancata connessione al database locale CINEMA");
                        }
                    }
                    // The sleep is skipped when a stop has been requested, so the loop exits
                    // without waiting.
                    if (!lAskToStop)
                    {
                        // lErrorOccurred is true both for real errors and for a pass with nothing
                        // to export. In both cases the loop pauses for WaitTime.
                        if (lErrorOccurred)
                        {
                            // Ho un errore, alzo e aspetto di più
                            Thread.Sleep(this.WaitTime);
                        }
                    }
                }
                else
                {
                    // Reached when the configuration could not be loaded. The loop waits and then
                    // forces another load attempt on the next pass.
                    if (!lAskToStop)
                    {
                        // A warning is logged on every tenth consecutive failed load, using the
                        // same counter pattern as the connection failures.
                        ErrorCounter++;
                        if (ErrorCounter >= 10)
                        {
                            ErrorCounter = 0;
                            clsLogger.Warn("Export ERROR Configurazione non corretta");
                        }
                        Thread.Sleep(this.WaitTime);
                    }
                    // Set even when a stop was requested. It has no effect then, because the loop
                    // ends.
                    lWaitingToReload = true;
                }
            } //FINE DEL dowhile che mi permette di rileggere i dati e continuare
              //OPPURE di richiedere uno stop.

            CloseConnections();
            // Cleared only after both connections are closed, so a caller polling Working knows
            // the databases are released.
            lWorking = false;
            clsLogger.Info("Export END");
        }

        /// <summary>
        /// Read-only view of lWorking. It is set and cleared only by Export.
        /// </summary>
        public bool Working
        {
            get
            {
                return lWorking;
            }
        }
    }
}

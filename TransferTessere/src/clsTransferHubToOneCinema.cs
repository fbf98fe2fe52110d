/*
 * Moves pending card records for one cinema from a central Oracle database into that cinema's
 * database, one record per pass, and deletes each from the centre once it is written. Export
 * drives the work: it checks both connections, asks GetDataToExport for the pending subscription
 * or balance change with the smallest central order id, and writes it to the cinema tables inside
 * a cinema transaction. It then deletes the central row inside a second transaction and commits or
 * rolls back both together. The two connection fields, the stop flag and the working flag are
 * instance state shared by these methods. Connections are built lazily by the check methods and
 * dropped by CloseConnections at the end of every Export. When a record's writes report failure a
 * copy goes to a not-exported table at the centre, and when it succeeds any such copy is removed.
 */
using System;
using System.Text;
using Priradex.Data;
using System.Data ;

namespace TransferTessere
{
    /// <summary>
    /// One instance serves one cinema and keeps its own pair of connections. lAskToStop is set by
    /// AskToStop and never cleared by any member here. After a stop request, every later Export on
    /// the same instance therefore skips the loop, closes the connections and returns.
    /// </summary>
    public class clsTransferHubToOneCinema
    {

        #region Member

        /// <summary>
        /// Connection to the central database. GetDataToExport reads through it, and every central
        /// delete and the not-exported bookkeeping also use it. It stays null until
        /// CheckConnectionHUB fills it through a ref parameter, and CloseConnections sets it back
        /// to null at the end of each Export.
        /// </summary>
        IConnection ConnectionHUB = null;
        /// <summary>
        /// Connection to the cinema database, which receives every write made in Export. Like the
        /// central one, it is filled through CheckConnectionCINEMA by ref and cleared again by
        /// CloseConnections.
        /// </summary>
        IConnection ConnectionCINEMA = null;

        /// <summary>
        /// Backing field for IdCinema. It is bound as :pIDCINEMA in both MIN queries, the record
        /// selects and the central deletes, so rows queued for other cinemas are never read or
        /// removed by this instance.
        /// </summary>
        private int nIdCinema = 0;
        /// <summary>
        /// Upper bound on committed records per Export call. With 3, the counter starts at 1 and
        /// rises after each commit, so the loop ends once it reaches 4. A value of 0 or less fails
        /// the first test, and nothing is transferred.
        /// </summary>
        private int nMaxTransfer;

        /// <summary>
        /// Stop request flag. It is read only in the loop condition of Export, and true makes that
        /// condition false before another record is fetched.
        /// </summary>
        private bool lAskToStop = false;
        private bool lWorking = false;
        
        /// <summary>
        /// Credentials and data source for the cinema database. The constructor overwrites all
        /// three, with TnsName receiving the DataSource argument, and they are passed on every
        /// cinema connection check.
        /// </summary>
        private string User = "cinema";
        private string Password = "cinema";
        private string TnsName = "";
        
        /// <summary>
        /// Credentials and data source for the central database, passed on every central connection
        /// check. The constructor overwrites these defaults as well.
        /// </summary>
        private string UserHub = "cinema";
        private string PasswordHub = "cinema";
        private string DataSourceHub = "inet";

        #endregion 

        /// <summary>
        /// Only stores the settings and opens no connection. MaxTranfer becomes nMaxTransfer and
        /// DataSource becomes TnsName, while the hub values keep their own names.
        /// </summary>
        public clsTransferHubToOneCinema(
            int IdCinema,
            int MaxTranfer,
            string User,
            string Password,
            string DataSource,
            string UserHub,
            string PasswordHub,
            string DataSourceHub
        )
        {
            // Assigned through the IdCinema property, which only writes nIdCinema.
            this.IdCinema = IdCinema;
            this.nMaxTransfer  = MaxTranfer;

            this.User = User;
            this.Password = Password;
            this.TnsName = DataSource;
            this.UserHub = UserHub;
            this.PasswordHub = PasswordHub;
            this.DataSourceHub = DataSourceHub;
        }


        #region Properties

        /// <summary>
        /// Read afresh by every central query and delete, so a new value takes effect on the next
        /// statement issued.
        /// </summary>
        public int IdCinema
        {
            get { return nIdCinema; }
            set { nIdCinema=value ; }
        }

        #endregion

        #region Connection

        /// <summary>
        /// Builds an Oracle connection when the reference is null, opens it if needed, and proves
        /// it works with a SYSDATE query. On any failure the connection is closed and set to null
        /// through the ref, so the caller's next check builds a new one.
        /// </summary>
        public static bool CheckConnection(ref Priradex.Data.IConnection Connection, string User, string Password, string DataSource)
        {
            clsLogger.Debug("CheckConnection INIZIO User = " + User + " DataSource = " + DataSource);
            bool lRet = false;
            try
            {
                // A non-null reference is kept even when it is closed or broken, and is only
                // reopened below. A fresh object is built only after a failed check has set the
                // reference to null.
                if (Connection == null)
                {
                    clsLogger.Debug("CheckConnection Costruttore connessione");
                    Connection = new Priradex.Data.oracle.CConnectionOracle();
                    // The three values are joined as key=value pairs, each ended by a semicolon,
                    // in the order user, password, data source.
                    Connection.ConnectionString = "user=" + User + ";password=" + Password + ";data source=" + DataSource + ";";
                }

                // An open failure is only logged. The state check below then returns false.
                if (Connection != null && Connection.State != ConnectionState.Open)
                {
                    try
                    {
                        clsLogger.Debug("CheckConnection Apertura connessione");
                        Connection.Open();
                    }
                    catch (Exception exOpen)
                    {
                        clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exOpen", exOpen);
                    }
                }


                // The probe runs only on an open connection. When Open threw or left the
                // connection in another state, control goes to the else-if warning and lRet stays
                // false.
                if (Connection != null && Connection.State == ConnectionState.Open)
                {

                    try
                    {
                        // DUAL has a single row, so a working connection yields exactly one row
                        // here. EOF or a NULL DATA_SISTEMA marks the connection as unusable.
                        string sSelect = "select SYSDATE as DATA_SISTEMA from dual";
                        IRecordSet oRS = (IRecordSet)Connection.ExecuteQuery(sSelect);
                        // The connection is good only if the probe returns a row with a non-NULL
                        // date.
                        lRet = ((oRS.EOF == false) && (oRS.Fields("DATA_SISTEMA").IsNull == false));
                        if (lRet == false)
                        {
                            clsLogger.Warn("CheckConnection richiesta sysdate NULLO");
                        }
                        oRS.Close();
                    }
                    catch (Exception exGetSysdate)
                    {
                        clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exGetSysdate", exGetSysdate);

                        lRet = false;
                    }
                }
                else if (Connection != null)
                {
                    clsLogger.Warn("CheckConnection Apertura connessione fallita");
                }
            }
            catch (Exception ex)
            {
                lRet = false;
                clsLogger.Error("CheckConnection User = " + User + " DataSource = " + DataSource + " exCheckConnection", ex);

            }

            // Every path above that leaves lRet false ends here: an open failure, a probe
            // exception, an empty or NULL probe result, or any other exception.
            if (lRet == false)
            {
                // Close sits in its own empty catch because the connection may be null or already
                // broken at this point.
                try { Connection.Close(); }
                catch { }

                // Since Connection is a ref parameter, this clears the caller's field itself
                // rather than a local copy.
                Connection = null;
            }

            clsLogger.Debug("CheckConnection FINE lRet = " + lRet.ToString());

            return lRet;
        }

        /// <summary>
        /// Passes the ConnectionCINEMA field by ref together with the cinema credentials, so the
        /// called check can build, replace or clear the field directly. Export calls it once per
        /// pass, and only after the central check has succeeded.
        /// </summary>
        public bool CheckConnectionCINEMA()
        {
            return clsTransferCinemaToHub.CheckConnection(ref ConnectionCINEMA, this.User, this.Password, this.TnsName);
        }

        /// <summary>
        /// Same pattern for the central connection, using the hub credentials. Export runs this
        /// check first, so a central failure stops the loop before the cinema connection is even
        /// checked.
        /// </summary>
        public bool CheckConnectionHUB()
        {
            return clsTransferCinemaToHub.CheckConnection(ref ConnectionHUB, this.UserHub, this.PasswordHub, this.DataSourceHub);
        }        

        /// <summary>
        /// Each connection is closed and nulled separately, so a failure on one still lets the
        /// other be released.
        /// </summary>
        public void CloseConnections()
        {
            try
            {
                // Close is called only on an open connection. A connection in any other state is
                // simply dropped by the assignment below.
                if (ConnectionHUB != null && ConnectionHUB.State == ConnectionState.Open)
                {
                    ConnectionHUB.Close();
                }

                // The field is cleared whether or not Close ran, so the next check starts from a
                // null reference.
                ConnectionHUB = null;
            }
            catch { }

            try
            {
                if (ConnectionCINEMA != null && ConnectionCINEMA.State == ConnectionState.Open)
                {
                    ConnectionCINEMA.Close();
                }

                ConnectionCINEMA = null;
            }
            catch { }
        }


        #endregion

        #region Query data        


        /// <summary>
        /// Picks the next record to send for this cinema: whichever of RRS_SMART_TESSERE and
        /// RRS_TESSERE holds the smallest ID_ORDINE_OPERAZIONE_HO. Subscriptions and balance
        /// changes therefore reach the cinema in one shared order. TypeRecord comes back Indefinito
        /// and the result is null when both tables are empty or a query throws.
        /// </summary>
        public IRecordSet GetDataToExport(ref EnumTypeRecord TypeRecord)
        {
            clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " START");
            IRecordSet oRS = null;

            string sSelect = "";
            TypeRecord = EnumTypeRecord.Indefinito;
            
            try
            {                
                // -1 marks a table with no pending rows for this cinema. The real minimum replaces
                // it only when one exists, so a stored id of -1 would look the same as an empty
                // table.
                int nIdOrdineOpRRS_SMART_TESSERE_HO = -1;
                int nIdOrdineOpRRS_TESSERE_HO = -1;
                
                IRecordSet oRSH = null;

                // MIN over no rows still returns one row holding NULL, so an empty table shows up
                // through IsNull rather than EOF. The -1 default stays in place in that case.
                sSelect = "select MIN(ID_ORDINE_OPERAZIONE_HO) as ID_ORDINE_OPERAZIONE_HO from RRS_SMART_TESSERE where IDCINEMA = :pIDCINEMA";
                clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " QUERY RRS_SMART_TESSERE = " + sSelect);
               
                // The query runs on ConnectionHUB without a null check, so a central check must
                // have succeeded first, as it does in Export. A null field throws, and the catch
                // below returns null.
                oRSH = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, new clsParameters(":pIDCINEMA", IdCinema));
                if (oRSH.EOF == false)
                {
                    if (oRSH.Fields("id_ordine_operazione_ho").IsNull == false)
                    {
                        // int.Parse works on the text of the value. A value that is not an integer
                        // or lies outside int range throws, and the catch turns that into a null
                        // result, which Export reads as nothing to export.
                        nIdOrdineOpRRS_SMART_TESSERE_HO = int.Parse(oRSH.Fields("id_ordine_operazione_ho").Value.ToString());
                    }
                }
                else
                {
                    //NESSUN RECORD DA EXPORTARE
                }
                // Closed before oRSH is reused for the second table.
                oRSH.Close();

                sSelect = "select MIN(ID_ORDINE_OPERAZIONE_HO) as ID_ORDINE_OPERAZIONE_HO from RRS_TESSERE where IDCINEMA = :pIDCINEMA";
                clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " QUERY RRS_TESSERE = " + sSelect);

                oRSH = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, new clsParameters(":pIDCINEMA", IdCinema));
                if (oRSH.EOF == false)
                {
                    if (oRSH.Fields("id_ordine_operazione_ho").IsNull == false)
                    {
                        nIdOrdineOpRRS_TESSERE_HO = int.Parse(oRSH.Fields("id_ordine_operazione_ho").Value.ToString());
                    }
                }
                else
                {
                    //NESSUN RECORD DA EXPORTARE
                }
                oRSH.Close();

                clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " IdOrdineOperazioneRRS_SMART_TESSERE_HO = " + nIdOrdineOpRRS_SMART_TESSERE_HO.ToString() + " IdOrdineOperazioneRRS_TESSERE_HO = " + nIdOrdineOpRRS_TESSERE_HO.ToString());

                // Both ids at -1 means neither table has rows for this cinema. Export treats the
                // null result as "nothing left" and stops the loop.
                if (nIdOrdineOpRRS_SMART_TESSERE_HO == -1 && nIdOrdineOpRRS_TESSERE_HO==-1)
                {
                    oRS = null;
                    TypeRecord = EnumTypeRecord.Indefinito;
                    clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString());
                }
                else if (nIdOrdineOpRRS_SMART_TESSERE_HO != -1 && nIdOrdineOpRRS_TESSERE_HO == -1)
                {
                    // Only the subscription table has rows for this cinema, so its smallest id is
                    // used.
                    TypeRecord = EnumTypeRecord.Abbonamento;

                    // The id is unique per cinema only together with IDCINEMA, so both are bound.
                    // The delete in Export uses the same pair.
                    sSelect = "select * from RRS_SMART_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                    clsParameters oPars = new clsParameters();
                    oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOpRRS_SMART_TESSERE_HO);
                    oPars.Add(":pIDCINEMA", IdCinema);

                    // The record set is returned still open and positioned on its row. Export
                    // reads its fields throughout the record and closes it afterwards.
                    oRS = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, oPars);
                    // EOF here means the row seen by the MIN query was gone by the time of this
                    // select. The empty record set is still returned, and Export treats it as
                    // nothing to export.
                    if (oRS.EOF == true)
                    {
                        clsLogger.Warn("GetDataToExport ERROR IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                    }
                    else
                    {
                        clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                    }
                }
                else if (nIdOrdineOpRRS_SMART_TESSERE_HO == -1 && nIdOrdineOpRRS_TESSERE_HO != -1)
                {
                    // Only the balance table has rows for this cinema, so its smallest id is used.
                    TypeRecord = EnumTypeRecord.Rateo;

                    sSelect = "select * from RRS_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                    clsParameters oPars = new clsParameters();
                    oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOpRRS_TESSERE_HO);
                    oPars.Add(":pIDCINEMA", IdCinema);

                    oRS = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, oPars);
                    if (oRS.EOF == true)
                    {
                        clsLogger.Warn("GetDataToExport ERROR IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                    }
                    else
                    {
                        clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                    }
                }
                else if (nIdOrdineOpRRS_SMART_TESSERE_HO != -1 && nIdOrdineOpRRS_TESSERE_HO != -1)
                {
                    // Equal ids fall to the else branch, so a balance change wins a tie. For
                    // example, smart id 40 and tessere id 40 give Rateo, while 39 and 40 give
                    // Abbonamento.
                    if (nIdOrdineOpRRS_SMART_TESSERE_HO < nIdOrdineOpRRS_TESSERE_HO)
                    {
                        TypeRecord = EnumTypeRecord.Abbonamento;

                        sSelect = "select * from RRS_SMART_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                        clsParameters oPars = new clsParameters();
                        oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOpRRS_SMART_TESSERE_HO);
                        oPars.Add(":pIDCINEMA", IdCinema);

                        oRS = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, oPars);
                        if (oRS.EOF == true)
                        {
                            clsLogger.Warn("GetDataToExport ERROR IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                        }
                        else
                        {
                            clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                        }
                    }
                    else
                    {
                        TypeRecord = EnumTypeRecord.Rateo;

                        sSelect = "select * from RRS_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                        clsParameters oPars = new clsParameters();
                        oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOpRRS_TESSERE_HO);
                        oPars.Add(":pIDCINEMA", IdCinema);

                        oRS = (IRecordSet)ConnectionHUB.ExecuteQuery(sSelect, oPars);
                        if (oRS.EOF == true)
                        {
                            clsLogger.Warn("GetDataToExport ERROR IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                        }
                        else
                        {
                            clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " TypeRecord = " + TypeRecord.ToString() + " righe trovate " + oRS.RecordCount.ToString());
                        }
                    }
                }                            
            }
            catch (Exception ex)
            {
                // Any exception, from a query, a Parse or a null connection, ends here with a null
                // result. TypeRecord keeps whatever value it was given before the throw.
                clsLogger.Error("GetDataToExport ERROR IdCinema = " + IdCinema.ToString() + " exGetDataToExport", ex);
                oRS = null;
            }

            clsLogger.Debug("GetDataToExport IdCinema = " + IdCinema.ToString() + " END" );

            return oRS;
        }

        #endregion

        #region Convert

        /// <summary>
        /// Builds an Oracle to_date literal. For example, 2005-02-22 09:05:07 gives
        /// to_date('22-02-2005 09.05.07','DD-MM-YYYY HH24.MI.SS').
        /// </summary>
        private string GetDateToOracle(DateTime dDate)
        {
            //"dd-mm-yyyy hh24.mi.ss" = 22/02/2005
            return "to_date('" + 
                dDate.Day.ToString("00") + "-" + 
                dDate.Month.ToString("00") + "-" + 
                dDate.Year.ToString("0000") + " " + 
                dDate.Hour.ToString("00") + "." + 
                dDate.Minute.ToString("00") + "." + 
                dDate.Second.ToString("00") + "'" + 
                ",'DD-MM-YYYY HH24.MI.SS')";
        }

        #endregion 

        #region Private Function

        /// <summary>
        /// Only sets a flag. Export reads it at the top of each pass, so the current record
        /// finishes first.
        /// </summary>
        public void AskToStop()
        {
            lAskToStop = true;
        }

        /// <summary>
        /// Export sets this to true when it starts and back to false when it returns.
        /// </summary>
        public bool Working
        {
            get
            {
                return this.lWorking;
            }

            set
            {
                // The setter is public, so outside code can change the flag, but every Export
                // overwrites it at its start and end.
                this.lWorking = value;
            }
        }

        /// <summary>
        /// Sends up to nMaxTransfer records, one per pass, each in its own cinema transaction. The
        /// central delete is opened only once the cinema writes have succeeded. nTransferOk counts
        /// only committed records, so a pass that rolls back without setting lExit does not use up
        /// the limit.
        /// </summary>
        public void Export()
        {
            // Set before anything else so that Working reads true for the whole run. It goes back
            // to false only after CloseConnections at the very end.
            lWorking = true;
            
            // lRet carries the success of the current record through its steps. lExit ends the
            // loop after the current pass.
            bool lRet = false;
            bool lExit = false;

            // Holds the number of committed records plus one. The for statement starts it at 1,
            // and only a full commit of both sides increments it.
            int nTransferOk = 0;

            IRecordSet oRS = null;
            string sSql = "";

            EnumTypeRecord TypeRecord;

            // Central order id of the current record. The central delete uses it, so that delete
            // removes exactly the row that was written to the cinema.
            int nIdOrdineOperazioneHO = 0;

            // These counts are reused for every statement of a record. Only some of them decide
            // lRet, and the rest are kept for logging.
            int nNumRecInsertedDB = 0;
            int nNumRecDeletedDB = 0;

            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " BEGIN");
            // A new parameter set is built for each statement, so parameters from one statement
            // never carry into the next.
            clsParameters oPars = null;

            // The loop also ends when a record fails (lExit), when a connection check fails, and
            // when AskToStop has been called. The stop flag is read only here, so a record already
            // started always runs through commit or rollback.
            for (nTransferOk = 1; (lAskToStop == false) && (nTransferOk <= nMaxTransfer) && (lExit == false); )
            {
                // Connections are checked on every pass. A failed check nulls the field, so the
                // next call builds a new connection instead of reusing a broken one.
                if (CheckConnectionHUB())
                {
                    if (CheckConnectionCINEMA())
                    {
                        // Reset before each fetch so that a value from the previous record cannot
                        // leak into this one.
                        TypeRecord = EnumTypeRecord.Indefinito;
                        oRS = this.GetDataToExport(ref TypeRecord);
                        // All three tests are needed: null means an error or empty tables, EOF
                        // means the row vanished, and Indefinito means neither table had rows.
                        if (oRS != null && oRS.EOF == false && TypeRecord != EnumTypeRecord.Indefinito )
                        {
                            lRet = false;
                            // The central order id is kept before any write, because both the
                            // delete at the centre and the set-aside copy are matched on it, not
                            // on the card keys.
                            nIdOrdineOperazioneHO = int.Parse( oRS.Fields("id_ordine_operazione_ho").Value.ToString());
                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " IdOrdineOperazione_ho = " + nIdOrdineOperazioneHO.ToString());
                            
                            // Every write to the cinema from here on belongs to this transaction.
                            // Each failure path below rolls it back before the centre is touched.
                            ConnectionCINEMA.BeginTransaction();

                            try
                            {
                                // Subscription record: check whether the cinema already holds it,
                                // add it when it is new and sold, then update the card in
                                // TEX.TESSERE.
                                if (TypeRecord == EnumTypeRecord.Abbonamento )
                                {
                                    #region Writing Smart Tessere

                                    //CONTROLLO ESISTENZA TESSERA
                                    sSql = "select * from CINEMA.S_SMART_TESSERE";
                                    sSql += " where ";
                                    sSql += " idtex = :pIDTEX";
                                    sSql += " and ";
                                    sSql += " codice_abbonamento = :pCODICE_ABBONAMENTO";

                                    clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Ricerca abbonamento in CINEMA.S_SMART_TESSERE " + sSql);

                                    oPars = new clsParameters();
                                    // IDTEX is parsed as long and CODICE_ABBONAMENTO is passed as
                                    // text. These two columns alone decide whether the
                                    // subscription already exists on the cinema.
                                    oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                    oPars.Add(":pCODICE_ABBONAMENTO", oRS.Fields("codice_abbonamento").Value.ToString());                                    

                                    // The card counts as new only when no S_SMART_TESSERE row has
                                    // this IDTEX and CODICE_ABBONAMENTO. An existing row skips the
                                    // inserts below, but TEX.TESSERE is still updated.
                                    IRecordSet oRSSMART = (IRecordSet)ConnectionCINEMA.ExecuteQuery(sSql, oPars);
                                    bool lNewCard = oRSSMART.EOF;
                                    oRSSMART.Close();

                                    //INIT RICARICA
                                    int nIdRicarica = 0;
                                    
                                    //CONSORZIO 
                                    int nIdConsorzio = 0;
                                    
                                    //RIMANENZA
                                    int nRimanenza = 0;

                                    //CONTROLLO ESISTENEZA TESSERA
                                    if (lNewCard == true )
                                    {   

                                        //CALCOLO IDRICARICA 
                                        sSql = "select ";
                                        // The next recharge number for the card is the highest so
                                        // far plus one. For example, existing 1, 2 and 3 give 4,
                                        // and no rows give 0 + 1 = 1.
                                        sSql += " nvl(max(idricarica),0) + 1 as idricarica";
                                        sSql += " from ";
                                        sSql += " tex.vendita_tessere ";
                                        sSql += " where ";
                                        sSql += " idtex = :pIDTEX";
                                        sSql += " and ";
                                        sSql += " pin = :pPIN";

                                        oPars = new clsParameters();
                                        oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                        oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                        // This query and the TEX.TESSERE read below run only for
                                        // new cards. An existing card keeps 0 in all three values
                                        // and never reaches the VENDITA_TESSERE insert.
                                        IRecordSet oRSVT = (IRecordSet)ConnectionCINEMA.ExecuteQuery(sSql, oPars);
                                        if (oRSVT.EOF == false && oRSVT.Fields("idricarica").IsNull == false)
                                        {
                                            nIdRicarica = int.Parse(oRSVT.Fields("idricarica").Value.ToString());
                                        }
                                        else
                                        {
                                            // Gives the same 1 that the nvl default would give,
                                            // for the case where no row or a NULL comes back.
                                            nIdRicarica = 1;
                                        }
                                        oRSVT.Close();


                                        //LEGGO IDCONSORZIO E RIMANENZA
                                        sSql = "select ";
                                        // nvl turns a NULL RIMANENZA into 0, so the rimanenza
                                        // IsNull test below can fail only when there is no row. A
                                        // row with a NULL IDCONSORZIO still leaves both values at
                                        // 0.
                                        sSql += " idconsorzio, nvl(rimanenza,0) as rimanenza";
                                        sSql += " from ";
                                        sSql += " tex.tessere ";
                                        sSql += " where ";
                                        sSql += " idtex = :pIDTEX";
                                        sSql += " and ";
                                        sSql += " pin = :pPIN";

                                        oPars = new clsParameters();
                                        oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                        oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                        IRecordSet oRST = (IRecordSet)ConnectionCINEMA.ExecuteQuery(sSql, oPars);

                                        // nIdConsorzio stays 0 when the card has no TEX.TESSERE
                                        // row or either column is NULL. That 0 is what skips the
                                        // VENDITA_TESSERE insert further down.
                                        if (oRST.EOF == false && oRST.Fields("idconsorzio").IsNull == false && oRST.Fields("rimanenza").IsNull == false)
                                        {
                                            nIdConsorzio = int.Parse(oRST.Fields("idconsorzio").Value.ToString());
                                            nRimanenza=int.Parse(oRST.Fields("rimanenza").Value.ToString());

                                        }
                                        oRST.Close();
                                    }

                                    // SE E' UNA NUOVA IN SERIMENTO
                                    if (lNewCard == true && oRS.Fields("venduto_annullato").Value.ToString() == "V")
                                    {
                                        
                                        // These columns are copied one to one from the central
                                        // row, except IDVEND, which comes from the sequence. PIN
                                        // is not stored in this table.
                                        sSql = "insert into CINEMA.S_SMART_TESSERE ";
                                        sSql += " (";
                                        sSql += " IDVEND,";
                                        sSql += " IDTEX,";
                                        sSql += " TIPO_TURNO,";
                                        sSql += " NUMERO_EVENTI,";                                        
                                        sSql += " VALIDITA,";
                                        sSql += " CODICE_ABBONAMENTO,";
                                        sSql += " NUM_PROG_ABB,";
                                        sSql += " RATEO,";
                                        sSql += " IVA_RATEO,";
                                        sSql += " RATEO_IMP_INTR,";
                                        sSql += " CAUSALE_OR,";
                                        sSql += " CORRISPETTIVOTITOLO,";
                                        sSql += " CORRISPETTIVOPREVENDITA,";
                                        sSql += " IVATITOLO,";
                                        sSql += " IVAPREVENDITA,";
                                        sSql += " TIPO_TITOLO,";
                                        sSql += " DATA_EMI,";
                                        sSql += " CF_ORGANIZZATORE,";
                                        sSql += " TIPO_IVA,";
                                        sSql += " NOMEPRE";
                                        sSql += " ) values (";
                                        // IDVEND comes from the cinema's own sequence, not from
                                        // the central row. The central IDVEND is kept only in the
                                        // set-aside copy.
                                        sSql += " CINEMA.SEQ_VENDITE.NEXTVAL,";
                                        
                                        sSql += " :pIDTEX,";
                                        sSql += " :pTIPO_TURNO,";
                                        sSql += " :pNUMERO_EVENTI,";
                                        sSql += " :pVALIDITA,";
                                        sSql += " :pCODICE_ABBONAMENTO,";
                                        sSql += " :pNUM_PROG_ABB,";
                                        sSql += " :pRATEO,";
                                        sSql += " :pIVA_RATEO,";
                                        sSql += " :pRATEO_IMP_INTR,";
                                        sSql += " :pCAUSALE_OR,";
                                        sSql += " :pCORRISPETTIVOTITOLO,";
                                        sSql += " :pCORRISPETTIVOPREVENDITA,";
                                        sSql += " :pIVATITOLO,";
                                        sSql += " :pIVAPREVENDITA,";
                                        sSql += " :pTIPO_TITOLO,";
                                        sSql += " :pDATA_EMI,";
                                        sSql += " :pCF_ORGANIZZATORE,";
                                        sSql += " :pTIPO_IVA,";
                                        sSql += " :pNOMEPRE";
                                        sSql += ")";

                                        clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Inserimento abbonamento in CINEMA.S_SMART_TESSERE " + sSql);

                                        oPars = new clsParameters();
                                        // Every value goes through ToString and then a typed Parse
                                        // under the current culture. A NULL or unparsable column
                                        // throws before the insert runs, and the outer catch rolls
                                        // back the cinema and ends the loop.
                                        oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                        oPars.Add(":pTIPO_TURNO", oRS.Fields("tipo_turno").Value.ToString());
                                        oPars.Add(":pNUMERO_EVENTI", long.Parse(oRS.Fields("numero_eventi").Value.ToString()));
                                        oPars.Add(":pVALIDITA", DateTime.Parse(oRS.Fields("validita").Value.ToString()));
                                        oPars.Add(":pCODICE_ABBONAMENTO", oRS.Fields("codice_abbonamento").Value.ToString());
                                        oPars.Add(":pNUM_PROG_ABB", long.Parse(oRS.Fields("num_prog_abb").Value.ToString()));
                                        oPars.Add(":pRATEO", decimal.Parse(oRS.Fields("rateo").Value.ToString()));
                                        oPars.Add(":pIVA_RATEO", decimal.Parse(oRS.Fields("iva_rateo").Value.ToString()));
                                        oPars.Add(":pRATEO_IMP_INTR", decimal.Parse(oRS.Fields("rateo_imp_intr").Value.ToString()));
                                        oPars.Add(":pCAUSALE_OR", oRS.Fields("causale_or").Value.ToString());
                                        oPars.Add(":pCORRISPETTIVOTITOLO", decimal.Parse(oRS.Fields("corrispettivotitolo").Value.ToString()));
                                        oPars.Add(":pCORRISPETTIVOPREVENDITA", decimal.Parse(oRS.Fields("corrispettivoprevendita").Value.ToString()));
                                        oPars.Add(":pIVATITOLO", decimal.Parse(oRS.Fields("ivatitolo").Value.ToString()));
                                        oPars.Add(":pIVAPREVENDITA", decimal.Parse(oRS.Fields("ivaprevendita").Value.ToString()));
                                        oPars.Add(":pTIPO_TITOLO", oRS.Fields("tipo_titolo").Value.ToString());
                                        oPars.Add(":pDATA_EMI", DateTime.Parse(oRS.Fields("data_emi").Value.ToString()));
                                        oPars.Add(":pCF_ORGANIZZATORE", oRS.Fields("cf_organizzatore").Value.ToString());
                                        oPars.Add(":pTIPO_IVA", oRS.Fields("tipo_iva").Value.ToString());
                                        oPars.Add(":pNOMEPRE", oRS.Fields("nomepre").Value.ToString());

                                        // Exactly one inserted row counts as success, and any
                                        // other count fails the record.
                                        nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);
                                        // set the value the rows afected by query
                                        lRet = (nNumRecInsertedDB == 1);

                                        if (lRet == false)
                                        {
                                            clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga inserita in CINEMA.S_SMART_TESSERE");
                                            // With lRet false, the TEX.TESSERE step is skipped and
                                            // a copy goes to RRS_SMART_TEX_NOT_EXPORTED. The
                                            // cinema transaction is then rolled back with no
                                            // central delete.
                                            lExit = true;
                                        }
                                        else
                                        {
                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Inserite " + nNumRecInsertedDB.ToString() + " righe in CINEMA.S_SMART_TESSERE");
                                        }

                                        // IN CASO DI NUOVA TESSERA SALVO SU VENDITA_TESSERE
                                        // MA NON SALVO SU VENDITE
                                        // PERCHè MANCANO GLI ID_IVA
                                        if (lRet == true && nIdConsorzio > 0)
                                        {
                                            sSql = "insert into tex.vendita_tessere";
                                            sSql += " (";
                                            sSql += " IDTEX,";
                                            sSql += " PIN,";
                                            sSql += " IDRICARICA,";
                                            sSql += " DATA_ORA,";
                                            sSql += " IDCONSORZIO,";
                                            sSql += " VENDUTA,";
                                            sSql += " VAL_TESSERA,";
                                            sSql += " VAL_SERVIZI,";
                                            sSql += " IDOPERATORE,";
                                            sSql += " NOMEOPERATORE,";
                                            sSql += " RIMANENZA";
                                            sSql += " )";
                                            sSql += " values ";
                                            sSql += " (";
                                            sSql += " :pIDTEX,";
                                            sSql += " :pPIN,";
                                            // IDRICARICA, IDCONSORZIO and RIMANENZA are inlined as
                                            // numbers read from the cinema just above. All values
                                            // coming from the central row stay bound parameters.
                                            sSql += " " + nIdRicarica.ToString() + ",";
                                            sSql += " :pDATA_ORA,";
                                            sSql += " " + nIdConsorzio.ToString() + ",";
                                            // VENDUTA, IDOPERATORE and NOMEOPERATORE take fixed
                                            // values for every such row and are not read from the
                                            // central record.
                                            sSql += " 1,";
                                            sSql += " :pVAL_TESSERA,";
                                            sSql += " :pVAL_SERVIZI,";
                                            sSql += " 0,";
                                            sSql += " 'XXX',";
                                            // nRimanenza is the balance read before this record's
                                            // TEX.TESSERE update, so this row keeps the old
                                            // balance rather than the NUMERO_EVENTI set further
                                            // down. For example, a card with RIMANENZA 2 and a
                                            // subscription of 10 events stores 2 here.
                                            sSql += " " + nRimanenza.ToString();
                                            sSql += " )";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Inserimento abbonamento in TEX.VENDITA_TESSERE " + sSql);

                                            oPars = new clsParameters();
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));
                                            // DATA_ORA takes the issue date of the subscription,
                                            // and the two values take the ticket and presale
                                            // amounts of the same row.
                                            oPars.Add(":pDATA_ORA", DateTime.Parse(oRS.Fields("data_emi").Value.ToString()));
                                            oPars.Add(":pVAL_TESSERA", decimal.Parse(oRS.Fields("corrispettivotitolo").Value.ToString()));
                                            oPars.Add(":pVAL_SERVIZI", decimal.Parse(oRS.Fields("corrispettivoprevendita").Value.ToString()));

                                            // A count other than one fails the record and, through
                                            // lExit, ends the loop.
                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);
                                            lRet = (nNumRecInsertedDB == 1);

                                            if (lRet == false)
                                            {
                                                clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga inserita in TEX.VENDITA_TESSERE");
                                                lExit = true;
                                            }
                                            else
                                            {
                                                clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Inserite " + nNumRecInsertedDB.ToString() + " righe in TEX.VENDITA_TESSERE");
                                            }

                                            if (lRet == true)
                                            {
                                                // Earlier sales of this card are removed after the
                                                // new VENDITA_TESSERE row is written. The row count
                                                // is kept but does not affect lRet.
                                                sSql = "delete from TEX.VENDITE";
                                                sSql += " where ";
                                                sSql += " IDTEX = :pIDTEX";
                                                sSql += " and ";
                                                sSql += " PIN = :pPIN";

                                                clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Eliminazione vecchie vendite da TEX.VENDITE " + sSql);

                                                oPars = new clsParameters();
                                                oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                                oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                                // The delete matches every TEX.VENDITE row of the
                                                // card by IDTEX and PIN, so removing zero rows is
                                                // accepted as readily as removing many.
                                                nNumRecDeletedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // An already present card, or a cancellation, is not an
                                        // error here, so the TEX.TESSERE step below still runs.
                                        lRet = true ;
                                        clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Tessera già presente in S_SMART_TESSERE.");
                                    }
                                    #endregion

                                    #region Writing Tessere

                                    // Reached for an existing card, a cancellation, or after
                                    // successful inserts. A failed insert skips this step.
                                    if (lRet == true )
                                    {
                                        // A sale enables the card and sets both TOTING and
                                        // RIMANENZA to the number of events. For example,
                                        // NUMERO_EVENTI 10 gives TOTING 10 and RIMANENZA 10.
                                        if (oRS.Fields("venduto_annullato").Value.ToString() == "V")
                                        {
                                        
                                            // SCADENZA takes the subscription's VALIDITA and
                                            // DOTAZIONEF its code, and the card is matched by
                                            // IDTEX and PIN.
                                            sSql = "update TEX.TESSERE set ";
                                            sSql += " ENABLED = 1,";
                                            sSql += " SCADENZA = :pSCADENZA,";
                                            sSql += " DOTAZIONEF = :pCODICE_ABBONAMENTO,";
                                            sSql += " TOTING = :pNUMERO_EVENTI,";
                                            sSql += " RIMANENZA = :pNUMERO_EVENTI";
                                            sSql += " where ";
                                            sSql += " IDTEX = :pIDTEX";
                                            sSql += " and ";
                                            sSql += " PIN = :pPIN";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornamento abbonamento in TEX.TESSERE " + sSql);

                                            oPars = new clsParameters();
                                            // This is a direct cast, unlike the DateTime.Parse
                                            // used for the same field elsewhere. It needs the
                                            // field to hold a DateTime, not a string or NULL.
                                            oPars.Add(":pSCADENZA", (DateTime)oRS.Fields("VALIDITA").Value);
                                            oPars.Add(":pCODICE_ABBONAMENTO", oRS.Fields("CODICE_ABBONAMENTO").Value.ToString() );
                                            oPars.Add(":pNUMERO_EVENTI", long.Parse(oRS.Fields("NUMERO_EVENTI").Value.ToString()));
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                            // The row count of this update is only logged further
                                            // down and does not change lRet.
                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars,false);

                                        }
                                        else
                                        {
                                            //PER ANNULLAMENTO DI ABBONAMENTO NON PIU PRESENTE

                                            // INSERISCO RECORD IN RS_TEMP_TESSERE CON ID_ORDINE_OPERAZIONE A 0
                                            // PER EVITARE CHE LA VENDITA CHE VIENE CREATA SU RIBALTONE 
                                            // VENGA ESPORTATA SUL CINEMA 
                                            // PRIMA DI AVER AGGIORNATO
                                            // I DATI DELLA TESSERA
                                            sSql = "insert into CINEMA.RS_TEMP_TESSERE";
                                            sSql += " (ID_ORDINE_OPERAZIONE, IDCINEMA, VENDUTO_ANNULLATO, IDTEX, PIN, VAL)";
                                            sSql += " values ";
                                            sSql += " (";

                                            sSql += " :pID_ORDINE_OPERAZIONE,";
                                            sSql += " :pIDCINEMA,";
                                            sSql += " :pVENDUTO_ANNULLATO,";
                                            sSql += " :pIDTEX,";
                                            sSql += " :pPIN,";
                                            // VAL is written as 0 here, unlike the Rateo path,
                                            // which stores the row's own VAL.
                                            sSql += " 0";
                                            sSql += " )";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornamento abbonamento in TEX.TESSERE (ANNULLO ABB.FASE 1)" + sSql);

                                            oPars = new clsParameters();
                                            // This is the row's ID_ORDINE_OPERAZIONE column, not
                                            // the ID_ORDINE_OPERAZIONE_HO used to pick and delete
                                            // the central record.
                                            oPars.Add(":pID_ORDINE_OPERAZIONE", long.Parse(oRS.Fields("id_ordine_operazione").Value.ToString()));
                                            oPars.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));
                                            oPars.Add(":pVENDUTO_ANNULLATO", oRS.Fields("venduto_annullato").Value.ToString());
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                            // The insert count is not checked, and the update
                                            // below runs regardless.
                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);

                                            // A cancellation disables the card and clears
                                            // DOTAZIONEF. The counters are still reset from the
                                            // row's NUMERO_EVENTI.
                                            sSql = "update TEX.TESSERE set ";
                                            sSql += " ENABLED = 0,";
                                            sSql += " SCADENZA = :pSCADENZA,";
                                            sSql += " DOTAZIONEF = null,";
                                            sSql += " TOTING = :pNUMERO_EVENTI,";
                                            sSql += " RIMANENZA = :pNUMERO_EVENTI";
                                            sSql += " where ";
                                            sSql += " IDTEX = :pIDTEX";
                                            sSql += " and ";
                                            sSql += " PIN = :pPIN";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornamento abbonamento in TEX.TESSERE (ANNULLO ABB.FASE 2)" + sSql);

                                            oPars = new clsParameters();
                                            // SCADENZA keeps the subscription's VALIDITA even
                                            // though the card is being disabled.
                                            oPars.Add(":pSCADENZA", DateTime.Parse(oRS.Fields("VALIDITA").Value.ToString()));
                                            oPars.Add(":pNUMERO_EVENTI", long.Parse  (oRS.Fields("NUMERO_EVENTI").Value.ToString()));
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);

                                        }
                                        // Both branches end with lRet true whatever the update
                                        // counts were. The record therefore always goes on to the
                                        // set-aside cleanup and the central delete.
                                        lRet = true;

                                        if (lRet == false)
                                        {
                                            clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga aggiornata in TEX.TESSERE");
                                            lExit = true;
                                        }
                                        else
                                        {
                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornate " + nNumRecInsertedDB.ToString() + " righe in TEX.TESSERE");
                                        }
                                    }
                                    #endregion

                                    // On success the set-aside copy of this record is removed. On
                                    // failure one is written to RRS_SMART_TEX_NOT_EXPORTED for a
                                    // later retry. This runs on the central connection before the
                                    // central transaction is opened.
                                    if (lRet == false)
                                    {
                                        RecordAbbonamentoNonEsportato(oRS, false);
                                    }
                                    else
                                    {
                                        RecordAbbonamentoNonEsportato(oRS, true);
                                    }
                                }
                                else if (TypeRecord == EnumTypeRecord.Rateo )
                                {
                                    //INIZIO SCRITTURA RATEO DI ABBONAMENTO 
                                    int nVal = int.Parse(oRS.Fields("VAL").Value.ToString());
           
                                    // The RS_TEMP_TESSERE row carries the same six values that the
                                    // final delete below matches on, so that delete removes this
                                    // row.
                                    sSql = "insert into CINEMA.RS_TEMP_TESSERE";
                                    sSql += " (ID_ORDINE_OPERAZIONE, IDCINEMA, VENDUTO_ANNULLATO, IDTEX, PIN, VAL)";
                                    sSql += " values ";
                                    sSql += " (";

                                    sSql += " :pID_ORDINE_OPERAZIONE,";
                                    sSql += " :pIDCINEMA,";
                                    sSql += " :pVENDUTO_ANNULLATO,";
                                    sSql += " :pIDTEX,";
                                    sSql += " :pPIN,";
                                    sSql += " :pVAL";
                                    sSql += " )";

                                    clsLogger.Info("Export IdCinema = " + IdCinema.ToString()  + " Inserimento in CINEMA.RS_TEMP_TESSERE su TEX.TESSERE " + sSql );

                                    oPars = new clsParameters();
                                    oPars.Add(":pID_ORDINE_OPERAZIONE", long.Parse(oRS.Fields("id_ordine_operazione").Value.ToString()));
                                    oPars.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));
                                    oPars.Add(":pVENDUTO_ANNULLATO", oRS.Fields("venduto_annullato").Value.ToString());
                                    oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                    oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));
                                    oPars.Add(":pVAL", long.Parse(oRS.Fields("val").Value.ToString()));

                                    // The RS_TEMP_TESSERE row is written before RIMANENZA changes
                                    // and is deleted again at the end, all inside the cinema
                                    // transaction.
                                    nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);
                                    // set the value the rows afected by query
                                    lRet = (nNumRecInsertedDB == 1);

                                    if (lRet == true)
                                    {
                                        if (nVal > 0)
                                        {
                                            // If RIMANENZA is NULL the sum stays NULL, yet the row
                                            // still counts as one updated row.
                                            sSql = "update TEX.TESSERE";
                                            sSql += " set ";
                                            sSql += " RIMANENZA = RIMANENZA + :pVAL";
                                            sSql += " where ";
                                            sSql += " IDTEX = :pIDTEX";
                                            sSql += " and ";
                                            sSql += " PIN = :pPIN";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornamento rimanenza su TEX.TESSERE " + sSql);

                                            oPars = new clsParameters();
                                            oPars.Add(":pVAL", long.Parse(oRS.Fields("VAL").Value.ToString()));
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars,false);
                                            // A top-up must update exactly one card row, or the
                                            // record fails.
                                            lRet = (nNumRecInsertedDB == 1);
                                        }
                                        else if (nVal < 0)
                                        {
                                            // The statement is the same as the top-up; only the
                                            // way its row count is treated differs.
                                            sSql = "update TEX.TESSERE";
                                            sSql += " set ";
                                            sSql += " RIMANENZA = RIMANENZA + :pVAL";
                                            sSql += " where ";
                                            sSql += " IDTEX = :pIDTEX";
                                            sSql += " and ";
                                            sSql += " PIN = :pPIN";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornamento rimanenza su TEX.TESSERE " + sSql);
                                            
                                            oPars = new clsParameters();
                                            oPars.Add(":pVAL", long.Parse(oRS.Fields("VAL").Value.ToString()));
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));

                                            // A deduction is accepted whatever the row count, so a
                                            // card that does not exist still lets the record
                                            // through.
                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars,false);
                                            //La delete viene fatta anche se la tessera è messa a portoghesa

                                            lRet = true;
                                        }
                                        else
                                        {
                                            // VAL 0 changes nothing on the card but still counts
                                            // as success.
                                            lRet = true;
                                        }

                                        // Reached in all three VAL cases, except for a top-up that
                                        // did not hit exactly one row.
                                        if (lRet == true)
                                        {
                                            //Elimino il record dalla tabella di appoggio             
                                            sSql = "delete from CINEMA.RS_TEMP_TESSERE where ";
                                            sSql += " id_ordine_operazione = :pID_ORDINE_OPERAZIONE";
                                            sSql += " and idcinema = :pIDCINEMA";
                                            sSql += " and venduto_annullato = :pVENDUTO_ANNULLATO";
                                            sSql += " and idtex = :pIDTEX";
                                            sSql += " and pin = :pPIN";
                                            sSql += " and val = :pVAL";

                                            oPars = new clsParameters();
                                            oPars.Add(":pID_ORDINE_OPERAZIONE", long.Parse(oRS.Fields("id_ordine_operazione").Value.ToString()));
                                            oPars.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));
                                            oPars.Add(":pVENDUTO_ANNULLATO", oRS.Fields("venduto_annullato").Value.ToString());
                                            oPars.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                                            oPars.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));
                                            oPars.Add(":pVAL", long.Parse(oRS.Fields("val").Value.ToString()));

                                            // The delete count is not checked, so the record
                                            // counts as written even when no row matches.
                                            nNumRecInsertedDB = ConnectionCINEMA.ExecuteNonQuery(sSql, oPars, false);
                                        }
                                    }

                                    if (lRet == false)
                                    {
                                        clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga aggiornata");

                                        // The failed balance change is copied to
                                        // RRS_TEX_NOT_EXPORTED before the loop stops.
                                        RecordRateoNonEsportato(oRS, false);

                                        // Because the central row was not deleted, the same record
                                        // is picked first again on the next Export. Later balance
                                        // changes for this cinema wait behind it.
                                        lExit = true;
                                    }
                                    else
                                    {
                                        clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Aggiornate " + nNumRecInsertedDB.ToString() + " righe.");

                                        // On success, any copy stored by an earlier failure of the
                                        // same record is removed, matched by central order id and
                                        // cinema.
                                        RecordRateoNonEsportato(oRS, true);
                                    }
                                    #region Writing Rateo
                                    #endregion
                                    //FINE SCRITTURA RATEO DI ABBONAMENTO 
                                } 
                                
                                // SE IL RECORD è STATO INSERITO
                                // O AGGIORNO LE TABELLE 
                                // RRS LOCALE
                                if (lRet == true)
                                {
                                    // The centre is changed only after every cinema write has
                                    // succeeded. Both transactions are then committed or rolled
                                    // back together.
                                    ConnectionHUB.BeginTransaction();

                                    try
                                    {
                                        // The table that loses its row follows TypeRecord: a
                                        // subscription is removed from RRS_SMART_TESSERE and a
                                        // balance change from RRS_TESSERE.
                                        if (TypeRecord == EnumTypeRecord.Abbonamento)
                                        {

                                            sSql = "delete from RRS_SMART_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Eliminazione abbonamento Database centrale " + sSql);

                                            oPars = new clsParameters();
                                            // nIdOrdineOperazioneHO was read from the same row
                                            // before the cinema writes, and IdCinema narrows the
                                            // match to this cinema.
                                            oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOperazioneHO);
                                            oPars.Add(":pIDCINEMA", IdCinema);

                                            nNumRecDeletedDB = ConnectionHUB.ExecuteNonQuery(sSql, oPars, false);
                                            // Exactly one central row must be deleted. Zero means
                                            // the row is already gone, and both sides are rolled
                                            // back.
                                            lRet = (nNumRecDeletedDB == 1);

                                            if (lRet == false)
                                            {
                                                clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga eliminata da RRS_SMART_TESSERE");
                                                lExit = true;
                                            }
                                            else
                                            {
                                                clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Eliminate da RRS_SMART_TESSERE " + nNumRecDeletedDB.ToString() + " righe.");
                                            }
                                        }
                                        else if (TypeRecord == EnumTypeRecord.Rateo)
                                        {
                                            // Same rule as the subscription delete: exactly one
                                            // row is removed, or both sides roll back and the loop
                                            // ends.
                                            sSql = "delete from RRS_TESSERE where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";

                                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Eliminazione rateo da Database centrale " + sSql);

                                            oPars = new clsParameters();
                                            oPars.Add(":pID_ORDINE_OPERAZIONE_HO", nIdOrdineOperazioneHO);
                                            oPars.Add(":pIDCINEMA", IdCinema);

                                            nNumRecDeletedDB = ConnectionHUB.ExecuteNonQuery(sSql, oPars, false);
                                            lRet = (nNumRecDeletedDB == 1);

                                            if (lRet == false)
                                            {
                                                clsLogger.Warn("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga eliminata da RRS_TESSERE");
                                                lExit = true;
                                            }
                                            else
                                            {
                                                clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Eliminate da RRS_TESSERE " + nNumRecDeletedDB.ToString() + " righe.");
                                            }
                                        }
                                        clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Operazione terminata " + nTransferOk.ToString() + " di " + nMaxTransfer.ToString() + " lRet = " + lRet.ToString() + " lExit = " + lExit.ToString());

                                        if (lRet == true)
                                        {
                                            // The cinema commits first, then the centre. The
                                            // counter moves on only after both have committed.
                                            ConnectionCINEMA.EndTransaction();
                                            ConnectionHUB.EndTransaction();

                                            // Only here does the counter move, so records that are
                                            // rolled back or skipped never count toward
                                            // nMaxTransfer.
                                            nTransferOk++;
                                        }
                                        else
                                        {
                                            clsLogger.Warn("Export RollBack CINEMA e HUB");

                                            ConnectionCINEMA.RollBack();
                                            // lExit is already true on this path, so the loop ends
                                            // after this pass.
                                            ConnectionHUB.RollBack();
                                        }
                                    }
                                    catch (Exception exWriteToHUB)
                                    {
                                        // An exception while deleting at the centre undoes both
                                        // sides. The same record is then picked again on the next
                                        // pass.
                                        clsLogger.Warn("Export RollBack CINEMA e HUB");

                                        ConnectionCINEMA.RollBack();
                                        ConnectionHUB.RollBack();

                                        clsLogger.Error("Export ERROR IdCinema = " + IdCinema.ToString() + " query = " + sSql + " exWriteToHUB", exWriteToHUB);
                                    }
                                }
                                else
                                {

                                    clsLogger.Warn("Export ERROR IdCinema = " + IdCinema.ToString() + " NESSUN RECORD AGGIUNTO " + sSql);
                                    clsLogger.Warn("Export RollBack CINEMA");

                                    // A record that fails before the centre is touched rolls back
                                    // only the cinema, since no central transaction is open.
                                    ConnectionCINEMA.RollBack();
                                    lExit = true;
                                }
                            }
                            catch (Exception exWriteToCINEMA)
                            {
                                clsLogger.Warn("Export RollBack CINEMA");

                                // Any exception in the cinema writes, including a Parse of a NULL
                                // or malformed field, rolls back the cinema and ends the loop.
                                ConnectionCINEMA.RollBack();

                                clsLogger.Error("Export ERROR IdCinema = " + IdCinema.ToString() + " query = " + sSql + " exWriteToCINEMA", exWriteToCINEMA);
                                lExit = true;
                            }

                            // The record set from GetDataToExport is closed after every record,
                            // whatever the outcome of the writes. The reference is cleared before
                            // the next fetch.
                            oRS.Close();
                            oRS = null;
                        }
                        else
                        {
                            // A record set can come back with no rows when the matching row
                            // disappears between the MIN query and the select.
                            if (oRS != null)
                            {
                                oRS.Close();
                            }

                            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " Nessuna riga da esportare");

                            // With nothing left to send, the loop ends even though fewer than
                            // nMaxTransfer records were sent.
                            lExit = true;
                        }
                    }
                    else
                    { 
                        // A failed cinema check ends the loop. The central connection stays open
                        // until CloseConnections runs after the loop.
                        lExit = true;
                    }
                }
                else
                { 
                    // A failed central check ends the loop before the cinema connection is checked
                    // at all.
                    lExit = true;
                    clsLogger.Warn("Export Mancata connessione al database INET IdCinema = " + IdCinema.ToString() + " lAskToStop = " + lAskToStop.ToString() + " lExit = " + lExit.ToString() + " " + nTransferOk.ToString() + " di " + nMaxTransfer.ToString());
                }

                clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " lAskToStop = " + lAskToStop.ToString() + " lExit = " + lExit.ToString() + " " + nTransferOk.ToString() + " di " + nMaxTransfer.ToString());
            }

            // Connections are closed and nulled on every exit, so the next Export starts from
            // fresh ones.
            CloseConnections();

            clsLogger.Info("Export IdCinema = " + IdCinema.ToString() + " END" );

            // Cleared last, after CloseConnections has run, so a caller polling Working sees false
            // only once the connections have been dealt with.
            lWorking = false;
        }
               

        /// <summary>
        /// With lDelete false, the balance-change row is stored in RRS_TEX_NOT_EXPORTED. With true,
        /// any stored copy with the same central order id is removed. Exceptions are swallowed so
        /// this bookkeeping can never abort the transfer.
        /// </summary>
        private bool RecordRateoNonEsportato(IRecordSet oRS, bool lDelete)
        {
            bool lRet = false;
 
            try 
            {
                string sSql = "";
                // One parameter set serves whichever of the two statements runs.
                clsParameters oPrams = new clsParameters();

                if (lDelete == false)
                {
                    // The copy keeps both order ids, the cinema, the sale flag, the card keys and
                    // VAL, so it holds every value the Rateo path used.
                    sSql = "insert into " +
                        " RRS_TEX_NOT_EXPORTED " +
                        " (" +
                        " ID_ORDINE_OPERAZIONE_HO," +
                        " ID_ORDINE_OPERAZIONE," +
                        " IDCINEMA," +
                        " VENDUTO_ANNULLATO," +
                        " IDTEX," +
                        " PIN," +
                        " VAL" +
                        " ) values (" +
                        " :pID_ORDINE_OPERAZIONE_HO," +
                        " :pID_ORDINE_OPERAZIONE," +
                        " :pIDCINEMA," +
                        " :pVENDUTO_ANNULLATO," +
                        " :pIDTEX," +
                        " :pPIN," +
                        " :pVAL" + 
                        ")" ;
                    // Each Parse throws on a NULL or non-numeric column. The empty catch then
                    // drops the copy without any log.
                    oPrams.Add(":pID_ORDINE_OPERAZIONE_HO", long.Parse(oRS.Fields("id_ordine_operazione_ho").Value.ToString()));
                    oPrams.Add(":pID_ORDINE_OPERAZIONE", long.Parse(oRS.Fields("id_ordine_operazione").Value.ToString())   );
                    oPrams.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));
                    oPrams.Add(":pVENDUTO_ANNULLATO", oRS.Fields("venduto_annullato").Value.ToString());
                    oPrams.Add(":pIDTEX", long.Parse(oRS.Fields("idtex").Value.ToString()));
                    oPrams.Add(":pPIN", long.Parse(oRS.Fields("pin").Value.ToString()));
                    oPrams.Add(":pVAL", long.Parse(oRS.Fields("val").Value.ToString()));

                    ConnectionHUB.ExecuteNonQuery(sSql, oPrams, true);
                }
                else
                { 
                    // Matching only on central order id and cinema removes every stored copy of
                    // this record, however many failures stored one.
                    sSql = "delete from RRS_TEX_NOT_EXPORTED where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";
                    oPrams.Add(":pID_ORDINE_OPERAZIONE_HO", long.Parse(oRS.Fields("id_ordine_operazione_ho").Value.ToString()));
                    oPrams.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));

                    ConnectionHUB.ExecuteNonQuery(sSql, oPrams, true);
                }
            }
            catch
            {
            }
         

            return lRet;
        }

        /// <summary>
        /// Same as RecordRateoNonEsportato, for subscriptions in RRS_SMART_TEX_NOT_EXPORTED.
        /// Exceptions are swallowed as well.
        /// </summary>
        private bool RecordAbbonamentoNonEsportato(IRecordSet oRS, bool lDelete)
        {
            bool lRet = false;
            
            try
            {
                // The statement is assembled in a StringBuilder and turned into text only when it
                // is executed.
                StringBuilder sSql = new StringBuilder();
                clsParameters oPrams = new clsParameters();

                if (lDelete == false)
                {
                    // Besides the columns sent to S_SMART_TESSERE, the copy also stores both order
                    // ids, IDCINEMA, VENDUTO_ANNULLATO, the central IDVEND and PIN.
                    sSql.Append(" insert into RRS_SMART_TEX_NOT_EXPORTED ");
                    sSql.Append("(ID_ORDINE_OPERAZIONE_HO,");
                    sSql.Append(" ID_ORDINE_OPERAZIONE,");
                    sSql.Append(" IDCINEMA,");
                    sSql.Append(" VENDUTO_ANNULLATO,");
                    sSql.Append(" IDVEND,");
                    sSql.Append(" IDTEX,");
                    sSql.Append(" PIN,");
                    sSql.Append(" TIPO_TURNO,");
                    sSql.Append(" NUMERO_EVENTI,");
                    sSql.Append(" VALIDITA,");
                    sSql.Append(" CODICE_ABBONAMENTO,");
                    sSql.Append(" NUM_PROG_ABB,");
                    sSql.Append(" RATEO,");
                    sSql.Append(" IVA_RATEO,");
                    sSql.Append(" RATEO_IMP_INTR,");
                    sSql.Append(" CAUSALE_OR,");
                    sSql.Append(" CORRISPETTIVOTITOLO,");
                    sSql.Append(" CORRISPETTIVOPREVENDITA,");
                    sSql.Append(" IVATITOLO,");
                    sSql.Append(" IVAPREVENDITA,");
                    sSql.Append(" TIPO_TITOLO,");
                    sSql.Append(" DATA_EMI,");
                    sSql.Append(" CF_ORGANIZZATORE,");
                    sSql.Append(" TIPO_IVA,");
                    sSql.Append(" NOMEPRE");
                    sSql.Append(" )");
                    sSql.Append(" values ");
                    sSql.Append(" (");
                    sSql.Append(" :pID_ORDINE_OPERAZIONE_HO,");
                    sSql.Append(" :pID_ORDINE_OPERAZIONE,");
                    sSql.Append(" :pIDCINEMA,");
                    sSql.Append(" :pVENDUTO_ANNULLATO,");
                    sSql.Append(" :pIDVEND,");
                    sSql.Append(" :pIDTEX,");
                    sSql.Append(" :pPIN,");
                    sSql.Append(" :pTIPO_TURNO,");
                    sSql.Append(" :pNUMERO_EVENTI,");
                    sSql.Append(" :pVALIDITA,");
                    sSql.Append(" :pCODICE_ABBONAMENTO,");
                    sSql.Append(" :pNUM_PROG_ABB,");
                    sSql.Append(" :pRATEO,");
                    sSql.Append(" :pIVA_RATEO,");
                    sSql.Append(" :pRATEO_IMP_INTR,");
                    sSql.Append(" :pCAUSALE_OR,");
                    sSql.Append(" :pCORRISPETTIVOTITOLO,");
                    sSql.Append(" :pCORRISPETTIVOPREVENDITA,");
                    sSql.Append(" :pIVATITOLO,");
                    sSql.Append(" :pIVAPREVENDITA,");
                    sSql.Append(" :pTIPO_TITOLO,");
                    sSql.Append(" :pDATA_EMI,");
                    sSql.Append(" :pCF_ORGANIZZATORE,");
                    sSql.Append(" :pTIPO_IVA,");
                    sSql.Append(" :pNOMEPRE");
                    sSql.Append(")");

                    // These seven columns are parsed with no NULL check. A NULL key throws and,
                    // through the empty catch, no copy is stored.
                    oPrams.Add(":pID_ORDINE_OPERAZIONE_HO", long.Parse(oRS.Fields("ID_ORDINE_OPERAZIONE_HO").Value.ToString()));
                    oPrams.Add(":pID_ORDINE_OPERAZIONE", long.Parse(oRS.Fields("ID_ORDINE_OPERAZIONE").Value.ToString()));
                    oPrams.Add(":pIDCINEMA", long.Parse(oRS.Fields("IDCINEMA").Value.ToString()));
                    oPrams.Add(":pVENDUTO_ANNULLATO", oRS.Fields("VENDUTO_ANNULLATO").Value.ToString());
                    oPrams.Add(":pIDVEND", long.Parse(oRS.Fields("IDVEND").Value.ToString()));
                    oPrams.Add(":pIDTEX", long.Parse(oRS.Fields("IDTEX").Value.ToString()));
                    oPrams.Add(":pPIN", long.Parse(oRS.Fields("PIN").Value.ToString()));
                    // NULL columns are replaced with "", 0 or the current time, so the copy can
                    // still be stored when the row itself is incomplete. The key columns above
                    // have no such fallback.
                    oPrams.Add(":pTIPO_TURNO", oRS.Fields("TIPO_TURNO").IsNull==true?"":oRS.Fields("TIPO_TURNO").Value.ToString());
                    oPrams.Add(":pNUMERO_EVENTI", oRS.Fields("NUMERO_EVENTI").IsNull == true ? 0 : long.Parse ( oRS.Fields("NUMERO_EVENTI").Value.ToString()));
                    // When present, VALIDITA and DATA_EMI are cast straight to DateTime, so a
                    // value that is not a DateTime throws and drops the copy. When NULL, they take
                    // the current local time.
                    oPrams.Add(":pVALIDITA", oRS.Fields("validita").IsNull == true ? System.DateTime.Now : (System.DateTime)oRS.Fields("validita").Value );
                    oPrams.Add(":pCODICE_ABBONAMENTO", oRS.Fields("codice_abbonamento").IsNull  == true ? "" : oRS.Fields("codice_abbonamento").Value.ToString());
                    oPrams.Add(":pNUM_PROG_ABB", oRS.Fields("num_prog_abb").IsNull == true ? 0 : long.Parse ( oRS.Fields("num_prog_abb").Value.ToString()));
                    oPrams.Add(":pRATEO", oRS.Fields("rateo").IsNull == true ? 0 : decimal .Parse ( oRS.Fields("rateo").Value.ToString()));
                    oPrams.Add(":pIVA_RATEO", oRS.Fields("iva_rateo").IsNull == true ? 0 : decimal .Parse ( oRS.Fields("iva_rateo").Value.ToString()));
                    oPrams.Add(":pRATEO_IMP_INTR", oRS.Fields("rateo_imp_intr").IsNull == true ? 0 :decimal.Parse ( oRS.Fields("rateo_imp_intr").Value.ToString()));
                    oPrams.Add(":pCAUSALE_OR", oRS.Fields("causale_or").IsNull == true ? "" :oRS.Fields("causale_or").Value.ToString());
                    oPrams.Add(":pCORRISPETTIVOTITOLO", oRS.Fields("corrispettivotitolo").IsNull == true ? 0 : decimal .Parse ( oRS.Fields("corrispettivotitolo").Value.ToString()));
                    oPrams.Add(":pCORRISPETTIVOPREVENDITA",  oRS.Fields("corrispettivoprevendita").IsNull == true ? 0 : decimal .Parse ( oRS.Fields("corrispettivoprevendita").Value.ToString()));
                    oPrams.Add(":pIVATITOLO", oRS.Fields("ivatitolo").IsNull == true ? 0: decimal .Parse ( oRS.Fields("ivatitolo").Value.ToString()));
                    oPrams.Add(":pIVAPREVENDITA", oRS.Fields("ivaprevendita").IsNull == true ? 0 : decimal .Parse ( oRS.Fields("ivaprevendita").Value.ToString()));
                    oPrams.Add(":pTIPO_TITOLO", oRS.Fields("tipo_titolo").IsNull == true ? "" : oRS.Fields("tipo_titolo").Value.ToString());
                    oPrams.Add(":pDATA_EMI",  oRS.Fields("data_emi").IsNull == true ? System.DateTime.Now : (System.DateTime)oRS.Fields("data_emi").Value );
                    oPrams.Add(":pCF_ORGANIZZATORE", oRS.Fields("cf_organizzatore").IsNull == true ? "" : oRS.Fields("cf_organizzatore").Value.ToString());
                    oPrams.Add(":pTIPO_IVA", oRS.Fields("tipo_iva").IsNull == true ? "" : oRS.Fields("tipo_iva").Value.ToString());
                    oPrams.Add(":pNOMEPRE",  oRS.Fields("nomepre").IsNull == true ? "" : oRS.Fields("nomepre").Value.ToString());
                    
                    // Inserted on the central connection, while the source record set is only
                    // read, never changed.
                    ConnectionHUB.ExecuteNonQuery(sSql.ToString(), oPrams, true);
                } 
                else 
                { 
                    // Deletion matches on the central order id and the cinema, as the hub's own
                    // records do.
                    string sSql2 = "delete from RRS_SMART_TEX_NOT_EXPORTED where ID_ORDINE_OPERAZIONE_HO = :pID_ORDINE_OPERAZIONE_HO and IDCINEMA = :pIDCINEMA";
                    // Same two-column match as RecordRateoNonEsportato, applied to
                    // RRS_SMART_TEX_NOT_EXPORTED.
                    oPrams.Add(":pID_ORDINE_OPERAZIONE_HO", long.Parse(oRS.Fields("id_ordine_operazione_ho").Value.ToString()));
                    oPrams.Add(":pIDCINEMA", long.Parse(oRS.Fields("idcinema").Value.ToString()));

                    ConnectionHUB.ExecuteNonQuery(sSql2, oPrams, true);
                }
            }
            catch
            {
            }


            return lRet;
        }

        #endregion
    }
}

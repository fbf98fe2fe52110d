/*
 * Runs the hub-to-cinema service end to end. The constructor resets the hub's rrs_ staging tables
 * and its rs_ tables. It lists two enabled cinemas in elenco_cinema, on CINEMA1 and CINEMA2, drops
 * the not-exported set-aside tables, and clears each cinema's tables. Each test queues sales or
 * balance changes on the hub for a cinema id, starts the service, and polls until that cinema's
 * hub rows are gone. It then reads the cinema's tex.tessere to see the effect. SetIni or an ini
 * rewrite changes the service's settings, and the last test runs the service under a shifted
 * clock.
 */
using System;
using System.Data;
using System.IO;
using System.Threading;
using Xunit;

namespace TransferTessere.Tests
{
    /// <summary>
    /// The HubToCinema service under mono-service: the hub INET, cinema 1 on CINEMA1 and cinema 2 on
    /// CINEMA2, each its own database.
    /// </summary>
    public class HubToCinemaServiceTests : IDisposable
    {
        readonly ServiceHost oService = new ServiceHost("WServiceTransferHubToCinema", "WServiceTransferHubToCinema");

        public HubToCinemaServiceTests()
        {
            // Each elenco_cinema row maps a cinema id to a data source name and carries an enabled
            // flag that later tests switch off. The set-aside tables are dropped so a test can see
            // the service create them again.
            Db.Exec("INET", "delete from rrs_smart_tessere", "delete from rrs_tessere", "delete from elenco_cinema",
                "delete from rs_smart_tessere", "delete from rs_tessere",
                "drop table if exists rrs_tex_not_exported", "drop table if exists rrs_smart_tex_not_exported",
                "insert into elenco_cinema values (1, 'Cinema Uno', 'Uno', 'CINEMA1', 1)",
                "insert into elenco_cinema values (2, 'Cinema Due', 'Due', 'CINEMA2', 1)");
            foreach (string tns in new[] { "CINEMA1", "CINEMA2" })
            {
                Db.Exec(tns, "delete from s_smart_tessere", "delete from rs_temp_tessere", "delete from tex.tessere",
                    "delete from tex.vendita_tessere", "delete from tex.vendite");
            }
        }

        public void Dispose()
        {
            oService.Dispose();
        }

        static void AddCard(string tns, long idtex, int rimanenza)
        {
            // The last value is rimanenza, the card's balance, which the tests read back after the
            // service applies a change.
            Db.Exec(tns, "insert into tex.tessere values (" + idtex + ", 55, 7, 0, null, 'OLD', 0, " + rimanenza + ")");
        }

        static void AddSale(int ho, int idcinema, string vendutoAnnullato, long idtex)
        {
            // ho fills both of the first two columns. vendutoAnnullato 'V' queues a sale and 'A'
            // queues a cancellation, as the tests below use them.
            Db.Exec("INET", "insert into rrs_smart_tessere values (" + ho + ", " + ho + ", " + idcinema + ", '" + vendutoAnnullato + "', 77, " + idtex +
                ", 55, 'T1', 10, to_date('31-01-2027 10.00.00','DD-MM-YYYY HH24.MI.SS'), 'ABB1', 1, 1.5, 0.2, 0.1, 'C', 20, 1.5, 2, 0.1, 'TT', " +
                "to_date('01-12-2026 09.30.15','DD-MM-YYYY HH24.MI.SS'), 'CFORG', 'A', 'Pre')");
        }

        static void AddBalance(int ho, int idcinema, long idtex, int val)
        {
            // val is added to the card's rimanenza at the cinema. In the first test, rimanenza 5
            // plus val 40 gives 45.
            Db.Exec("INET", "insert into rrs_tessere values (" + ho + ", " + ho + ", " + idcinema + ", 'V', " + idtex + ", 55, " + val + ")");
        }

        static DataRow Card(string tns, long idtex)
        {
            return Db.Query(tns, "select * from tex.tessere where idtex = " + idtex).Rows[0];
        }

        static long OnHub(string where)
        {
            // Counts the matching pending rows in both hub staging tables; zero means the service
            // has consumed every one.
            return Db.Count("INET", "rrs_smart_tessere", where) + Db.Count("INET", "rrs_tessere", where);
        }

        void SetIni(string key, string value)
        {
            string[] lines = File.ReadAllLines(oService.Ini);
            // Only lines that begin with "key=" are rewritten. A key missing from the ini is not
            // added, so the setting then stays unchanged.
            for (int i = 0; i < lines.Length; i++) if (lines[i].StartsWith(key + "=")) lines[i] = key + "=" + value;
            File.WriteAllLines(oService.Ini, lines);
        }

        [Fact]
        public void AppliesACardSaleAndATopUpToTheirCinemasAndStopsOnSigterm()
        {
            // Card 1001 already has a vendita_tessere row with idricarica 4 and two tex.vendite
            // rows. After the sale, the test expects a new vendita_tessere row with idricarica 5
            // and no tex.vendite rows left.
            AddCard("CINEMA1", 1001, 3);
            Db.Exec("CINEMA1", "insert into tex.vendita_tessere (idtex, pin, idricarica) values (1001, 55, 4)",
                "insert into tex.vendite values (1001, 55)", "insert into tex.vendite values (1001, 55)");
            AddSale(10, 1, "V", 1001);
            AddCard("CINEMA2", 2001, 5);
            AddBalance(11, 2, 2001, 40);
            oService.Start();

            Assert.True(Db.WaitFor(() => OnHub("1 = 1") == 0));
            // The new s_smart_tessere row must take its idvend from cinema.seq_vendite, so it
            // equals the sequence's last value.
            DataRow sale = Db.Query("CINEMA1", "select s.*, q.last_value from s_smart_tessere s, cinema.seq_vendite q").Rows[0];
            Assert.Equal(Convert.ToInt64(sale["LAST_VALUE"]), Convert.ToInt64(sale["IDVEND"]));
            Assert.Equal("ABB1", sale["CODICE_ABBONAMENTO"]);
            // The new row takes its consortium id and value from the card, and its rimanenza is
            // the card's 3 from before the sale.
            DataRow ricarica = Db.Query("CINEMA1", "select * from tex.vendita_tessere where idricarica = 5").Rows[0];
            Assert.Equal(7, ricarica["IDCONSORZIO"]);
            Assert.Equal(20m, ricarica["VAL_TESSERA"]);
            Assert.Equal(3, ricarica["RIMANENZA"]);
            Assert.Equal(0, Db.Count("CINEMA1", "tex.vendite"));
            DataRow card = Card("CINEMA1", 1001);
            // After the sale, the card is enabled, holds the abbonamento code in dotazionef, and
            // both toting and rimanenza equal 10, a value carried by AddSale's row.
            Assert.Equal(new object[] { 1, "ABB1", 10, 10 }, new[] { card["ENABLED"], card["DOTAZIONEF"], card["TOTING"], card["RIMANENZA"] });
            Assert.Equal(45, Card("CINEMA2", 2001)["RIMANENZA"]);
            // The service creates both set-aside tables on the hub even when no record was set
            // aside.
            Assert.Equal(2, Db.Count("INET", "user_tables", "table_name in ('RRS_TEX_NOT_EXPORTED', 'RRS_SMART_TEX_NOT_EXPORTED')"));

            Assert.True(oService.Stop());
        }

        [Fact]
        public void CancellationsDisableDeductionsAlwaysPassAndFailedTopUpsAreKept()
        {
            // Card 1001 starts enabled, with dotazionef ABB1 and a matching sale. Cancellation 20
            // must therefore disable it and clear dotazionef.
            AddCard("CINEMA1", 1001, 3);
            Db.Exec("CINEMA1", "insert into s_smart_tessere (idvend, idtex, codice_abbonamento) values (500, 1001, 'ABB1')",
                "update tex.tessere set enabled = 1, dotazionef = 'ABB1'");
            AddSale(20, 1, "A", 1001);
            // Deduction 21 targets a card that does not exist at cinema 1, yet it must pass.
            // Top-up 22 targets a missing card at cinema 2, so it must stay on the hub and be
            // copied into rrs_tex_not_exported.
            AddBalance(21, 1, 9999, -4);
            AddBalance(22, 2, 8888, 6);
            // Cinema 2's set-aside copies under the same central ids as cinema 1's records.
            Db.Exec("INET", "create table rrs_smart_tex_not_exported as select * from rrs_smart_tessere where id_ordine_operazione_ho = -1",
                "create table rrs_tex_not_exported as select * from rrs_tessere where id_ordine_operazione_ho = -1",
                "insert into rrs_smart_tex_not_exported (id_ordine_operazione_ho, idcinema) values (20, 2)",
                "insert into rrs_tex_not_exported (id_ordine_operazione_ho, idcinema) values (21, 2)");
            oService.Start();

            // The wait needs three conditions at once: cinema 1 drained, the set-aside table
            // present, and top-up 22 set aside.
            Assert.True(Db.WaitFor(() => OnHub("idcinema = 1") == 0 && Db.Count("INET", "user_tables", "table_name = 'RRS_TEX_NOT_EXPORTED'") == 1 &&
                                         Db.Count("INET", "rrs_tex_not_exported", "id_ordine_operazione_ho = 22") == 1));
            DataRow card = Card("CINEMA1", 1001);
            Assert.Equal(0, card["ENABLED"]);
            Assert.Equal(DBNull.Value, card["DOTAZIONEF"]);
            Assert.Equal(1, Db.Count("INET", "rrs_tessere", "id_ordine_operazione_ho = 22"));
            // Cinema 1's set-aside entry for id 21 must be gone, while cinema 2's copies under the
            // same ids remain. The set-aside rows are therefore handled by cinema as well as by
            // id.
            Assert.Equal(0, Db.Count("INET", "rrs_tex_not_exported", "id_ordine_operazione_ho = 21 and idcinema = 1"));
            Assert.Equal(1, Db.Count("INET", "rrs_tex_not_exported", "id_ordine_operazione_ho = 21 and idcinema = 2"));
            Assert.Equal(1, Db.Count("INET", "rrs_smart_tex_not_exported", "id_ordine_operazione_ho = 20 and idcinema = 2"));
        }

        [Fact]
        public void MaxTransfersPerThreadBoundsOneRunOfACinema()
        {
            // With one transfer per run and a 4000 ms wait between runs, the three queued top-ups
            // must leave the hub one run at a time.
            SetIni("MAX_TRANSFERS_PER_THREAD", "1");
            SetIni("WAIT_TIME", "4000");
            AddCard("CINEMA1", 1001, 0);
            for (int ho = 30; ho < 33; ho++) AddBalance(ho, 1, 1001, 1);
            oService.Start();

            // Just after the first run, exactly two rows remain. They are still two 1.5 s later,
            // which shows the run stopped after one transfer.
            Assert.True(Db.WaitFor(() => OnHub("1 = 1") < 3));
            Assert.Equal(2, OnHub("1 = 1"));
            Thread.Sleep(1500);
            Assert.Equal(2, OnHub("1 = 1"));
            Assert.True(Db.WaitFor(() => OnHub("1 = 1") == 0));
            // Three top-ups of 1 on a card that starts at 0 give 3.
            Assert.Equal(3, Card("CINEMA1", 1001)["RIMANENZA"]);
        }

        [Fact]
        public void ADisabledCinemaGetsNothing()
        {
            // Cinema 2 is disabled, so its top-up 40 must stay on the hub while cinema 1's top-up
            // 41 is applied. The pause gives the service time to touch cinema 2 if it wrongly
            // would.
            Db.Exec("INET", "update elenco_cinema set enabled = 0 where idcinema = 2");
            AddCard("CINEMA1", 1001, 0);
            AddCard("CINEMA2", 2001, 0);
            AddBalance(40, 2, 2001, 5);
            AddBalance(41, 1, 1001, 5);
            oService.Start();

            Assert.True(Db.WaitFor(() => OnHub("idcinema = 1") == 0));
            Thread.Sleep(3000);
            Assert.Equal(1, OnHub("idcinema = 2"));
            Assert.Equal(0, Card("CINEMA2", 2001)["RIMANENZA"]);
        }

        [Fact]
        public void AChangedIniReloadsTheCinemaList()
        {
            Db.Exec("INET", "update elenco_cinema set enabled = 0 where idcinema = 2");
            AddCard("CINEMA2", 2001, 0);
            AddBalance(60, 2, 2001, 5);
            oService.Start();

            // The set-aside table appearing marks a finished run, after which the disabled
            // cinema's row must still be pending.
            Assert.True(Db.WaitFor(() => Db.Count("INET", "user_tables", "table_name = 'RRS_SMART_TEX_NOT_EXPORTED'") == 1));
            Thread.Sleep(3000);
            Assert.Equal(1, OnHub("idcinema = 2"));

            Db.Exec("INET", "update elenco_cinema set enabled = 1 where idcinema = 2");
            // Writing the ini back unchanged is enough to make the service reload, and with it the
            // cinema list, in which cinema 2 is now enabled.
            File.WriteAllText(oService.Ini, File.ReadAllText(oService.Ini));
            Assert.True(Db.WaitFor(() => OnHub("idcinema = 2") == 0));
            Assert.Equal(5, Card("CINEMA2", 2001)["RIMANENZA"]);
        }

        [Fact]
        public void OptimizeEmptiesTheHubsStagingTablesAtFive()
        {
            // These rows in the hub's rs_ tables are what the optimize step must empty.
            Db.Exec("INET", "insert into rs_smart_tessere (id_ordine_operazione, idcinema) values (1, 1)",
                "insert into rs_tessere (id_ordine_operazione, idcinema) values (1, 1)");
            // LD_PRELOAD and FAKETIME start the service with its clock at 05:00, the hour at which
            // the test expects the rs_ tables to be emptied.
            oService.Start("LD_PRELOAD", "/usr/lib/x86_64-linux-gnu/faketime/libfaketime.so.1", "FAKETIME", "@2026-12-16 05:00:00");

            Assert.True(Db.WaitFor(() => Db.Count("INET", "rs_smart_tessere") + Db.Count("INET", "rs_tessere") == 0));
        }
    }
}

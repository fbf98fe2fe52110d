/*
 * Runs the cinema-to-hub transfer service end to end and checks its results. The constructor
 * empties both tables on the CINEMA and INET databases. Each test seeds card and balance rows at
 * the cinema, starts the service, and then polls until the cinema side is drained or an expected
 * log line appears. HubInOrder reads the hub's rows back in insertion order, so a test can check
 * the order in which the service moved them. Dispose disposes the service host after every test,
 * whatever the test left running.
 */
using System;
using System.Data;
using System.IO;
using Xunit;

namespace TransferTessere.Tests
{
    /// <summary>
    /// The CinemaToHub service under mono-service: the local cinema is CINEMA (database cinema1),
    /// the hub INET.
    /// </summary>
    public class CinemaToHubServiceTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so each test gets its own host
        /// and its own Dispose.
        /// </summary>
        readonly ServiceHost oService = new ServiceHost("WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub");

        public CinemaToHubServiceTests()
        {
            // Both sides are emptied first, so the counts and row positions in the assertions see
            // only this test's rows.
            Db.Exec("CINEMA", "delete from rs_smart_tessere", "delete from rs_tessere");
            Db.Exec("INET", "delete from rs_smart_tessere", "delete from rs_tessere");
        }

        public void Dispose()
        {
            oService.Dispose();
        }

        static void AddCard(int id, int stato)
        {
            // The last value is stato. The second test shows that a card with stato 0 stays at the
            // cinema. The code 'ABB-' plus the id lets a test match a hub row to its source.
            Db.Exec("CINEMA", "insert into rs_smart_tessere values (" + id + ", 1, 'V', 77, 1001, 1234, 'T1', 10, " +
                "to_date('31-01-2027 10.00.00','DD-MM-YYYY HH24.MI.SS'), 'ABB-" + id + "', 1, 1.5, 0.2, 0.1, 'C', 20, 1, 2, 0.1, 'TT', " +
                "to_date('01-12-2026 09.30.15','DD-MM-YYYY HH24.MI.SS'), 'CFORG', 'A', 'Pre', " + stato + ")");
        }

        static void AddBalance(int id, string pin, int val)
        {
            // pin is spliced in as SQL text, so passing "null" inserts a NULL pin, which the
            // failed-insert test relies on to make the hub write fail.
            Db.Exec("CINEMA", "insert into rs_tessere values (" + id + ", 1, 'V', 1002, " + pin + ", " + val + ")");
        }

        /// <summary>The hub's rows of both tables in the order they were inserted.</summary>
        static DataTable HubInOrder()
        {
            // The rows of both tables are merged and sorted by xmin, PostgreSQL's id of the
            // inserting transaction. xmin is cast through text because an xid has no direct cast
            // to bigint. For example, a balance written in transaction 900 and a card written in
            // 901 come back as BALANCE, then CARD.
            return Db.Query("INET", "select * from (select 'CARD' as kind, id_ordine_operazione, xmin from rs_smart_tessere " +
                "union all select 'BALANCE' as kind, id_ordine_operazione, xmin from rs_tessere) x order by cast(cast(xmin as text) as bigint)");
        }

        static bool CinemaEmpty(string where = "1 = 1")
        {
            // The default filter matches every row. A filter such as "id_ordine_operazione = 6"
            // limits the check to that id in both tables.
            return Db.Count("CINEMA", "rs_smart_tessere", where) + Db.Count("CINEMA", "rs_tessere", where) == 0;
        }

        [Fact]
        public void MovesPendingRecordsToTheHubInOrderAndStopsOnSigterm()
        {
            // Card 7 is inserted before balance 4, yet the assertions below expect balance 4 first
            // on the hub, so the transfer order follows the id and not the insertion order.
            AddCard(7, 1);
            AddBalance(4, "99", 50);
            oService.Start();

            Assert.True(Db.WaitFor(() => CinemaEmpty()));
            DataTable hub = HubInOrder();
            Assert.Equal(new object[] { "BALANCE", 4 }, new[] { hub.Rows[0]["KIND"], hub.Rows[0]["ID_ORDINE_OPERAZIONE"] });
            Assert.Equal(new object[] { "CARD", 7 }, new[] { hub.Rows[1]["KIND"], hub.Rows[1]["ID_ORDINE_OPERAZIONE"] });
            // The card row read back from the hub shows that the dates and the decimal rateo
            // arrive unchanged.
            DataRow card = Db.Query("INET", "select * from rs_smart_tessere").Rows[0];
            Assert.Equal("ABB-7", card["CODICE_ABBONAMENTO"]);
            Assert.Equal(new DateTime(2027, 1, 31, 10, 0, 0), card["VALIDITA"]);
            Assert.Equal(new DateTime(2026, 12, 1, 9, 30, 15), card["DATA_EMI"]);
            Assert.Equal(1.5m, card["RATEO"]);
            Assert.Equal(50, Db.Query("INET", "select val from rs_tessere").Rows[0][0]);

            // The test ends by requiring Stop to report success.
            Assert.True(oService.Stop());
        }

        [Fact]
        public void CardsNotInStatoOneStayAndOnEqualIdsTheBalanceChangeGoesFirst()
        {
            // Card 1 has stato 0 and must stay, so the wait below checks only id 6; a plain
            // CinemaEmpty() would never become true.
            AddCard(1, 0);
            AddCard(6, 1);
            AddBalance(6, "99", 5);
            oService.Start();

            Assert.True(Db.WaitFor(() => CinemaEmpty("id_ordine_operazione = 6")));
            DataTable hub = HubInOrder();
            Assert.Equal(2, hub.Rows.Count);
            Assert.Equal("BALANCE", hub.Rows[0]["KIND"]);
            Assert.Equal("CARD", hub.Rows[1]["KIND"]);
            Assert.Equal(1, Db.Count("CINEMA", "rs_smart_tessere", "id_ordine_operazione = 1 and stato = 0"));
        }

        [Fact]
        public void AFailedHubInsertIsRolledBackAndTheLocalRowStays()
        {
            // The NULL pin makes the hub insert fail. The service must then log exWriteToHUB and
            // leave the cinema row in place.
            AddBalance(2, "null", 5);
            oService.Start();

            Assert.True(Db.WaitFor(() => oService.Log.Contains("exWriteToHUB")));
            Assert.Equal(1, Db.Count("CINEMA", "rs_tessere"));
            Assert.Equal(0, Db.Count("INET", "rs_tessere"));

            // The hub's transaction was rolled back, so the next record goes through it.
            Db.Exec("CINEMA", "delete from rs_tessere");
            // Balance 3 reaching the hub shows that the service keeps working after the failure.
            AddBalance(3, "99", 5);
            Assert.True(Db.WaitFor(() => CinemaEmpty()));
            Assert.Equal(1, Db.Count("INET", "rs_tessere", "id_ordine_operazione = 3"));
        }

        [Fact]
        public void AFailedHubCommitKeepsTheLocalRow()
        {
            // A deferred unique key lets the hub take the insert and refuse its commit.
            Db.Exec("INET", "alter table rs_tessere add constraint rs_tessere_once unique (id_ordine_operazione) deferrable initially deferred",
                "insert into rs_tessere values (5, 1, 'V', 1002, 99, 1)");
            // The finally block drops the deferred constraint even when an assertion fails, so
            // later tests never meet it.
            try
            {
                // Id 5 already exists on the hub, so the insert is accepted and the commit fails.
                // The service must log a rollback of both sides and keep the local row.
                AddBalance(5, "99", 5);
                oService.Start();

                Assert.True(Db.WaitFor(() => oService.Log.Contains("Export RollBack CINEMA e HUB")));
                Assert.Equal(1, Db.Count("CINEMA", "rs_tessere"));
                Assert.True(oService.Stop());
            }
            finally
            {
                Db.Exec("INET", "alter table rs_tessere drop constraint rs_tessere_once");
            }
        }

        [Fact]
        public void AChangedIniIsReloaded()
        {
            // The original ini text is kept, and writing it back later is the change the service
            // must notice and reload.
            string ini = File.ReadAllText(oService.Ini);
            File.WriteAllText(oService.Ini, ini.Replace("DATASOURCE_HUB=INET", "DATASOURCE_HUB=NOWHERE"));
            AddBalance(8, "99", 5);
            oService.Start();

            Assert.True(Db.WaitFor(() => oService.Log.Contains("DataSourceHub = NOWHERE")));
            // The fixed pause gives the service time in which it could wrongly move the row; the
            // count that follows proves it did not.
            System.Threading.Thread.Sleep(3000);
            Assert.Equal(1, Db.Count("CINEMA", "rs_tessere"));

            // Restoring the DATASOURCE_HUB line must be picked up without a restart; the row must
            // then reach INET.
            File.WriteAllText(oService.Ini, ini);
            Assert.True(Db.WaitFor(() => CinemaEmpty()));
            Assert.Equal(1, Db.Count("INET", "rs_tessere"));
        }
    }
}

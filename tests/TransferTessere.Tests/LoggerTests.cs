/*
 * Tests the outputs of clsLogger: mail to each configured recipient through the in-process
 * SmtpServer, events raised to LoggerEvent subscribers, and the log file. The constructor saves
 * TransferTessere.dll.ini, which sits beside the logger's assembly. Dispose writes that file back
 * and clears the logger's static mail settings, because that state outlives each test within the
 * process.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace TransferTessere.Tests
{
    /// <summary>
    /// clsLogger: the log file, the LoggerEvent listeners, and mail through an SMTP listener named
    /// by TransferTessere.dll.ini.
    /// </summary>
    public class LoggerTests : IDisposable
    {
        /// <summary>
        /// This is the ini that Init reads in the mail test, located beside the assembly that holds
        /// clsLogger.
        /// </summary>
        readonly string cIni = Path.Combine(Path.GetDirectoryName(typeof(clsLogger).Assembly.Location), "TransferTessere.dll.ini");
        readonly string cOldIni;
        readonly SmtpServer oSmtp = new SmtpServer();

        public LoggerTests()
        {
            cOldIni = File.ReadAllText(cIni);
        }

        public void Dispose()
        {
            File.WriteAllText(cIni, cOldIni);
            clsLogger.MailSmtp = "";
            clsLogger.Mails.Clear();
            oSmtp.Dispose();
        }

        string MailIni
        {
            get
            {
                // The two MAIL_DEST lines name two recipients. MAIL_PORT points at the port the
                // listener was given, so all mail stays on loopback.
                return "MAIL_DESC=Cassa\nMAIL_ACCOUNT=sender@example.org\nMAIL_SMTP=localhost\nMAIL_PORT=" + oSmtp.Port +
                       "\nMAIL_DEST=one@example.org\nMAIL_DEST=two@example.org\n";
            }
        }

        [Fact]
        public void WarningsAndErrorsAreMailedToEachRecipientAndInfoIsNot()
        {
            File.WriteAllText(cIni, MailIni);
            // Mails is cleared and lInitilized reset so that Init reads the new ini instead of
            // keeping an earlier test's settings.
            clsLogger.Mails.Clear();
            clsLogger.lInitilized = false;
            clsLogger.Init();

            clsLogger.Info("solo informazione");
            clsLogger.Warn("attenzione al cinema");
            clsLogger.Error("errore al cinema", new InvalidOperationException("connessione persa"));

            // The test waits for at least two mails, then pauses a second so that a late mail for
            // the Info line would still be counted. Exactly two must remain.
            Assert.True(Db.WaitFor(() => oSmtp.Mails.Count >= 2, 20));
            System.Threading.Thread.Sleep(1000);
            Assert.Equal(2, oSmtp.Mails.Count);
            SmtpServer.Mail warning = oSmtp.Mails.Single(m => m.Data.Contains("Subject: TransferTessere Cassa Warning "));
            SmtpServer.Mail error = oSmtp.Mails.Single(m => m.Data.Contains("Subject: TransferTessere Cassa Error "));
            foreach (SmtpServer.Mail mail in new[] { warning, error })
            {
                Assert.Equal("sender@example.org", mail.From);
                // The recipients are sorted because the order in which they are sent is not
                // checked.
                Assert.Equal(new[] { "one@example.org", "two@example.org" }, mail.To.OrderBy(t => t));
            }
            Assert.Contains("attenzione al cinema", warning.Data);
            Assert.Contains("errore al cinema", error.Data);
            Assert.Contains("connessione persa", error.Data);
        }

        [Fact]
        public void LoggerEventListenersGetMessageExceptionAndType()
        {
            object message = null;
            Exception exception = null;
            // type starts as Debug, so a listener that never ran fails the Warning assertion.
            EnumTypeLog type = EnumTypeLog.Debug;
            clsLoggerEventHandler listener = (m, e, t) => { message = m; exception = e; type = t; };
            var ex = new Exception("guasto");

            clsLogger.Instance.LoggerEvent += listener;
            clsLogger.Warn("messaggio", ex);
            // The listener is removed at once, so it cannot fire during later tests that log
            // through the same instance.
            clsLogger.Instance.LoggerEvent -= listener;

            Assert.Equal("messaggio", message);
            Assert.Same(ex, exception);
            Assert.Equal(EnumTypeLog.Warning, type);
        }

        [Fact]
        public void AQueuedMessageReachesTheLogFile()
        {
            // The Guid makes the line unique, so an older entry in the log cannot satisfy the
            // wait.
            string text = "riga " + Guid.NewGuid();
            clsLogger.Info(text);
            string log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TransferTessere.log");
            // Writing is queued, so the test polls for up to ten seconds instead of reading the
            // file once.
            Assert.True(Db.WaitFor(() => ServiceHost.Read(log).Contains(text), 10));
        }

        [Fact]
        public void BothServicesMailTheirStartAndStop()
        {
            foreach (string[] service in new[] { new[] { "WServiceTransferCinemaToHub", "WServiceTransferCinemaToHub" },
                                                 new[] { "WServiceTransferHubToCinema", "WServiceTransferHubToCinema" } })
            {
                using (var host = new ServiceHost(service[0], service[1]))
                {
                    // Each host gets the mail ini in its own folder. nBefore skips mails already
                    // received, so only this service's START and STOP count.
                    File.WriteAllText(Path.Combine(host.Folder, "TransferTessere.dll.ini"), MailIni);
                    int nBefore = oSmtp.Mails.Count;
                    host.Start();
                    Assert.True(Db.WaitFor(() => oSmtp.Mails.Skip(nBefore).Any(m => m.Data.Contains("START")), 20));
                    Assert.True(host.Stop());
                    Assert.True(Db.WaitFor(() => oSmtp.Mails.Skip(nBefore).Any(m => m.Data.Contains("STOP")), 20), service[1] + " STOP");
                }
            }
        }
    }
}

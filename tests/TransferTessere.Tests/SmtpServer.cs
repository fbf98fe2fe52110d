/*
 * Implements just enough SMTP for tests. A loopback listener on a port chosen by the system
 * accepts connections on a background thread and serves each one on its own thread. It records the
 * sender, the recipients and the body of each DATA block. Mails returns a copy made under the
 * lock, so a test can enumerate it while serving threads keep adding.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace TransferTessere.Tests
{
    /// <summary>
    /// A small SMTP listener on this machine's loopback that keeps every message it is given.
    /// </summary>
    sealed class SmtpServer : IDisposable
    {
        public sealed class Mail
        {
            public string From = "";
            public readonly List<string> To = new List<string>();
            public string Data = "";
        }

        /// <summary>
        /// Port 0 lets the system choose a free port, which is read back through Port.
        /// </summary>
        readonly TcpListener oListener = new TcpListener(IPAddress.Loopback, 0);
        readonly List<Mail> oMails = new List<Mail>();

        public SmtpServer()
        {
            oListener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public int Port
        {
            get { return ((IPEndPoint)oListener.LocalEndpoint).Port; }
        }

        public List<Mail> Mails
        {
            get { lock (oMails) return new List<Mail>(oMails); }
        }

        void Accept()
        {
            try
            {
                while (true)
                {
                    // Stop in Dispose makes AcceptTcpClient throw, and the catches below turn that
                    // into the end of the thread.
                    TcpClient client = oListener.AcceptTcpClient();
                    new Thread(() => Serve(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        void Serve(TcpClient client)
        {
            using (client)
            using (var reader = new StreamReader(client.GetStream()))
            using (var writer = new StreamWriter(client.GetStream()) { NewLine = "\r\n", AutoFlush = true })
            {
                var mail = new Mail();
                writer.WriteLine("220 localhost");
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    string command = line.ToUpperInvariant();
                    // Commands are matched without regard to case, but the addresses come from the
                    // original line, with spaces and angle brackets trimmed.
                    if (command.StartsWith("MAIL FROM:")) mail.From = line.Substring(10).Trim(' ', '<', '>');
                    if (command.StartsWith("RCPT TO:")) mail.To.Add(line.Substring(8).Trim(' ', '<', '>'));
                    if (command == "DATA")
                    {
                        writer.WriteLine("354 go on");
                        while ((line = reader.ReadLine()) != null && line != ".") mail.Data += line + "\n";
                        lock (oMails) oMails.Add(mail);
                        // After each message a fresh Mail starts, so one connection can deliver
                        // several messages.
                        mail = new Mail();
                    }
                    if (command == "QUIT")
                    {
                        writer.WriteLine("221 bye");
                        return;
                    }
                    // Every other command, and DATA once its body ends, is answered with 250,
                    // which is all a client needs to go on.
                    writer.WriteLine("250 ok");
                }
            }
        }

        public void Dispose()
        {
            oListener.Stop();
        }
    }
}

/*
 * Buffers log messages in a synchronized queue that a 100 ms timer drains into a log4net logger,
 * while also notifying event listeners and, for warnings and above, sending an email. Each static
 * level method (Info, Debug, Warn, Error, Fatal) first calls Init. On its first run, Init loads
 * the log4net configuration and the mail settings from files beside the assembly, then starts the
 * timer. The calling thread only enqueues a clsMessageLog, raises LoggerEvent synchronously and,
 * for Warn, Error and Fatal, starts an asynchronous SMTP send. The log4net write itself happens
 * later on the timer thread.
 */
using System;
using System.Reflection;

using System.Collections;
using System.IO;

using log4net;
using log4net.Config;

namespace TransferTessere
{
    /// <summary>
    /// Event arguments carrying a message, an optional exception and its level; the two-argument
    /// constructor leaves exception null.
    /// </summary>
    public class clsLoggerEvent : EventArgs
    {
        public Object message;
        public Exception exception;
        public EnumTypeLog TypeLog;

        public clsLoggerEvent(Object message, EnumTypeLog TypeLog)
        {
            this.message = message;
            this.TypeLog = TypeLog;
        }
        public clsLoggerEvent(Object message, Exception exception, EnumTypeLog TypeLog)
        {
            this.message = message;
            this.exception = exception;
            this.TypeLog = TypeLog;
        }



    }

    /// <summary>
    /// Queue entry built by the level methods and consumed by oTimerMsg_Elapsed; a null exception
    /// selects the log4net overload that takes only the message.
    /// </summary>
    public class clsMessageLog
    {
        public Object message;
        public Exception exception;
        public EnumTypeLog TypeLog;

        public clsMessageLog(Object message, EnumTypeLog TypeLog)
        {
            this.message = message;
            this.TypeLog = TypeLog;
        }
        public clsMessageLog(Object message, Exception exception, EnumTypeLog TypeLog)
        {
            this.message = message;
            this.exception = exception;
            this.TypeLog = TypeLog;
        }
    }


    /// <summary>
    /// Static facade over log4net; all state is static, and the singleton instance only hosts the
    /// LoggerEvent event.
    /// </summary>
    public class clsLogger
    {
        /// <summary>
        /// The log4net logger is named after the declaring type, clsLogger, so appenders and levels
        /// configured for that name decide what is written and which IsXxxEnabled checks pass.
        /// </summary>
        private static readonly ILog log = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType);

        //implementazione di un pattern singleton
        private static clsLogger oSingleInstance;
        /// <summary>
        /// Guards both singleton creation and Init; Init takes this lock and then reads Instance,
        /// which takes it again, and that works because Monitor locks are re-entrant on the same
        /// thread.
        /// </summary>
        private static object oLockSingleInstance = new object();
        /// <summary>
        /// Set to true at the start of Init; once true, later Init calls do nothing, so the
        /// configuration files are read at most once per process.
        /// </summary>
        public static bool lInitilized = false;

        /// <summary>
        /// Mail settings filled by Init from the ini file; while account or SMTP host is blank, or
        /// Mails is empty, SendMail sends nothing.
        /// </summary>
        public static string MailAccount = "";
        public static string MailPassword = "";
        public static string MailSmtp = "";
        public static string MailDescr = "";
        /// <summary>
        /// Zero means the SmtpClient default port is used.
        /// </summary>
        public static int MailPort = 0;
        /// <summary>
        /// One entry per MAIL_DEST line in the ini file; every address receives every mail.
        /// </summary>
        public static System.Net.Mail.MailAddressCollection Mails = new System.Net.Mail.MailAddressCollection();

        //unica proprieta', singleton instance
        public static clsLogger Instance
        {
            // The lock is taken on every read, not only on first creation, so concurrent first
            // calls still build exactly one instance.
            get
            {
                lock (oLockSingleInstance)
                {
                    // If the single instance is uninitialized,
                    // instantiate it through the private constructor.
                    if (null == oSingleInstance)
                    {
                        oSingleInstance = new clsLogger();
                    }

                    // Single instance is now initialized or wasinitialized 
                    // previously.

                    // Return the single instance.
                    return oSingleInstance;
                }
            }
        }

        /// <summary>
        /// Instance-level route to the same static singleton.
        /// </summary>
        public clsLogger GetInstance { get { return clsLogger.Instance; } }


        //definizione di un evento. E' la classe che ascolta che deve occuparsi di far eseguire il rpogramma nel giusto thread, vedi ThreadManager
        public event clsLoggerEventHandler LoggerEvent;


        public static void Init()
        {
            // The flag is set before any work, under the instance lock, so a failure while reading
            // the configuration is never retried and the timer handler is attached only once.
            lock (oLockSingleInstance)
            if (!lInitilized)
            {
                lInitilized = true;
                // Creating the singleton here ensures the LoggerEvent host exists before any
                // message is raised.
                clsLogger l = clsLogger.Instance;

                // Any failure below, such as a missing config, a bad port number or an invalid
                // address, is swallowed and stops reading the remaining ini lines; the timer is
                // still started afterwards.
                try
                {
                    // Removes the module file name from the assembly's full path, leaving its
                    // folder with the trailing separator, e.g. C:\app\TransferTessere.dll becomes
                    // C:\app\.
                    string path = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace(System.Reflection.Assembly.GetExecutingAssembly().ManifestModule.ToString(), "");

                    XmlConfigurator.Configure(new System.IO.FileInfo(path + "TransferTessere.dll.config"));

                    // The ini file is optional; without it, mail stays disabled.
                    if (System.IO.File.Exists(path + "TransferTessere.dll.ini"))
                    {
                        string[] lines = System.IO.File.ReadAllLines(path + "TransferTessere.dll.ini");
                        string Chiave, Val;
                        foreach (string line in lines)
                        {
                            // Blank lines, lines beginning with # at column zero and lines without
                            // = are skipped; the # check is not trimmed, so an indented # line is
                            // still parsed.
                            if (line.Trim() != "" && !line.StartsWith("#") && line.Contains("="))
                            {
                                // The key is the text before the first = and the value is the text
                                // up to the next =, both untrimmed and case-sensitive, so
                                // "MAIL_PORT=25" matches but "MAIL_PORT = 25" matches no case and
                                // is ignored.
                                Chiave = line.Split('=')[0];
                                Val = line.Split('=')[1];

                                switch (Chiave)
                                {
                                    case "MAIL_DESC":
                                        MailDescr = Val;
                                        break;
                                    case "MAIL_ACCOUNT":
                                        MailAccount = Val;
                                        break;
                                    case "MAIL_PASSWORD":
                                        MailPassword = Val;
                                        break;
                                    case "MAIL_SMTP":
                                        MailSmtp = Val;
                                        break;
                                    case "MAIL_PORT":
                                        // A non-numeric value throws here, which ends the ini
                                        // reading through the outer catch.
                                        MailPort = Int32.Parse(Val);
                                        break;
                                    case "MAIL_DEST":
                                        // Repeated MAIL_DEST lines accumulate, since each adds one
                                        // recipient.
                                        System.Net.Mail.MailAddress a = new System.Net.Mail.MailAddress(Val);
                                        Mails.Add(a);
                                        break;
                                }
                            }
                        }
                    }
                }
                catch { }

                //gestiore per l'invio
                oTimerMsg.Elapsed += new System.Timers.ElapsedEventHandler(oTimerMsg_Elapsed);
                // The handler is attached only inside this once-only block, so ticks are never
                // handled twice.
                oTimerMsg.Start();
            }

        }


        //timer di gestione della coda messaggi
        public static System.Collections.Queue QueueMessages = System.Collections.Queue.Synchronized(new System.Collections.Queue()); //invio tramite accodamente in una coda. Cosi'non rallento l'applicativo
        /// <summary>
        /// Ticks every 100 ms once started by Init; nothing is written to log4net before Init has
        /// run.
        /// </summary>
        public static System.Timers.Timer oTimerMsg = new System.Timers.Timer(100);
        private static void oTimerMsg_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Stopping the timer while draining prevents a second tick from running the handler
            // concurrently; it is restarted at the end.
            oTimerMsg.Stop();
            try
            {
                // Only the messages present at the start of the tick are drained, so messages
                // enqueued meanwhile wait for the next tick and the loop cannot run indefinitely.
                int messageCount = QueueMessages.Count;
                while (messageCount > 0)
                {
                    messageCount--;

                    clsMessageLog oTmpMessage = null;
                    // A null entry or one that is not a clsMessageLog yields null and is skipped
                    // without stopping the drain.
                    try { oTmpMessage = (clsMessageLog)QueueMessages.Dequeue(); } catch { oTmpMessage = null; }

                    if (oTmpMessage != null)
                    {
                        // Enum values other than the five listed are dequeued and dropped.
                        switch (oTmpMessage.TypeLog)
                        {
                            case EnumTypeLog.Debug:
                                if (oTmpMessage.exception == null) { log.Debug(oTmpMessage.message); } else { log.Debug(oTmpMessage.message, oTmpMessage.exception); }
                                break;
                            case EnumTypeLog.Info:
                                if (oTmpMessage.exception == null) { log.Info(oTmpMessage.message); } else { log.Info(oTmpMessage.message, oTmpMessage.exception); }
                                break;
                            case EnumTypeLog.Warning:
                                if (oTmpMessage.exception == null) { log.Warn(oTmpMessage.message); } else { log.Warn(oTmpMessage.message, oTmpMessage.exception); }
                                break;
                            case EnumTypeLog.Error:
                                if (oTmpMessage.exception == null) { log.Error(oTmpMessage.message); } else { log.Error(oTmpMessage.message, oTmpMessage.exception); }
                                break;
                            case EnumTypeLog.Fatal:
                                if (oTmpMessage.exception == null) { log.Fatal(oTmpMessage.message); } else { log.Fatal(oTmpMessage.message, oTmpMessage.exception); }
                                break;
                        }
                    }
                }
            }
            catch (Exception ex)
            { log.Error("oTimerMsg",ex); }
            // Runs after the catch too, so a failed tick does not stop later draining.
            oTimerMsg.Start();
        }

        /// <summary>
        /// Sends one mail per call with the level, the message and any exception, and attaches the
        /// file at LogFile when it is not blank.
        /// </summary>
        public static void SendMail(object message, Exception exception, EnumTypeLog TypeLog, string LogFile = "")
        {
            try
            {
                // All three conditions must hold, otherwise the call silently does nothing.
                if (MailAccount.Trim() != "" && MailSmtp.Trim() != "" && Mails.Count > 0)
                {
                    System.Net.Mail.MailMessage emailMessage = new System.Net.Mail.MailMessage();

                    emailMessage.From = new System.Net.Mail.MailAddress(MailAccount);
                    // Example subject: "TransferTessere Sede Error" followed by the current short
                    // date and long time, with an empty MailDescr leaving a double space.
                    emailMessage.Subject = "TransferTessere "+MailDescr+ " " + TypeLog.ToString() +" "+ DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToLongTimeString();


                    System.Net.Mail.SmtpClient emailClient;
                    
                    foreach (System.Net.Mail.MailAddress a in Mails)
                    {
                        emailMessage.To.Add(a);
                    }
                    // A null message throws here; the outer catch then drops the mail.
                    emailMessage.Body = message.ToString()+"\r\n";
                    if (exception != null)
                    {
                        emailMessage.Body += exception.ToString();
                    }

                    if (LogFile.Trim() != "")
                    {
                        emailMessage.Attachments.Add(new System.Net.Mail.Attachment(LogFile));
                    }

                    // A port of 0 or less lets SmtpClient use its default port.
                    if (MailPort > 0)
                    {
                        emailClient = new System.Net.Mail.SmtpClient(MailSmtp, MailPort);
                    }
                    else
                    {
                        emailClient = new System.Net.Mail.SmtpClient(MailSmtp);
                    }

                    // Authentication uses the process's default network credentials.
                    emailClient.Credentials = System.Net.CredentialCache.DefaultNetworkCredentials;
                    // Message and client are disposed only when the asynchronous send finishes,
                    // because SendAsync returns before the mail is sent.
                    emailClient.SendCompleted += (sender, e) => { emailMessage.Dispose(); emailClient.Dispose(); };
                    // Failures that occur after this call are reported only to SendCompleted,
                    // which ignores them; only synchronous failures reach the catch below.
                    emailClient.SendAsync(emailMessage, new object());
                }
            }
            catch
            {
                //mancato invio della mail
            }
        }

        public static void RaiseEventLogger(Object message, EnumTypeLog TypeLog)
        {
            // The null check avoids invoking an event with no subscribers; it is made on a copy, so
            // a listener leaving meanwhile cannot empty it.
            clsLoggerEventHandler oLoggerEvent = Instance.LoggerEvent;
            if (oLoggerEvent != null) //controllo prima che ci sia qualcuno che ascolta
            {
                oLoggerEvent(message, null, TypeLog);
            }
        }
        /// <summary>
        /// Listeners run synchronously on the logging caller's thread, and an exception they throw
        /// propagates to the level method's caller.
        /// </summary>
        public static void RaiseEventLogger(Object message, Exception exception, EnumTypeLog TypeLog)
        {
            clsLoggerEventHandler oLoggerEvent = Instance.LoggerEvent;
            if (oLoggerEvent != null) //controllo prima che ci sia qualcuno che ascolta
            {
                oLoggerEvent(message, exception, TypeLog);
            }
        }


        /// <summary>
        /// Uses the synchronized queue wrapper, so any thread may call it; an enqueue failure is
        /// swallowed and the message is lost.
        /// </summary>
        public static void EnqueueMessage(clsMessageLog oMessage)
        {
            try
            {
                QueueMessages.Enqueue(oMessage);
            }
            catch
            {
            }
        }

        public static void Info(Object message)
        {
            // After the first call, Init only takes the lock and tests the flag.
            Init();
            // The level is checked on the calling thread, so a disabled level is neither queued,
            // raised as an event nor mailed.
            if (log.IsInfoEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, EnumTypeLog.Info));
                RaiseEventLogger(message, EnumTypeLog.Info);
            }
        }
        public static void Info(Object message, Exception exception)
        {
            Init();
            if (log.IsInfoEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, exception, EnumTypeLog.Info));
                RaiseEventLogger(message, exception, EnumTypeLog.Info);
            }
        }
        public static void Debug(Object message)
        {
            Init();
            if (log.IsDebugEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, EnumTypeLog.Debug));
                RaiseEventLogger(message, EnumTypeLog.Debug);
            }
        }
        public static void Debug(Object message, Exception exception)
        {
            Init();
            if (log.IsDebugEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, exception, EnumTypeLog.Debug));
                RaiseEventLogger(message, exception, EnumTypeLog.Debug);
            }
        }


        public static void Warn(Object message)
        {
            Init();
            if (log.IsWarnEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, EnumTypeLog.Warning));
                RaiseEventLogger(message, EnumTypeLog.Warning);
                // Warn, Error and Fatal also mail, after the message is queued and listeners have
                // run.
                SendMail(message, null, EnumTypeLog.Warning, "");
            }
        }
        public static void Warn(Object message, Exception exception)
        {
            Init();
            if (log.IsWarnEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, exception, EnumTypeLog.Warning));
                RaiseEventLogger(message, exception, EnumTypeLog.Warning);
                SendMail(message, exception, EnumTypeLog.Warning, "");
            }
        }

        public static void Error(Object message)
        {
            Init();
            if (log.IsErrorEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, EnumTypeLog.Error));
                RaiseEventLogger(message, EnumTypeLog.Error);
                SendMail(message, null, EnumTypeLog.Error, "");
            }
        }
        public static void Error(Object message, Exception exception)
        {
            Init();
            if (log.IsErrorEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, exception, EnumTypeLog.Error));
                RaiseEventLogger(message, exception, EnumTypeLog.Error);
                SendMail(message, exception, EnumTypeLog.Error, "");
            }
        }

        public static void Fatal(Object message)
        {
            Init();
            if (log.IsFatalEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, EnumTypeLog.Fatal));
                RaiseEventLogger(message, EnumTypeLog.Fatal);
                SendMail(message, null, EnumTypeLog.Fatal, "");
            }
        }
        public static void Fatal(Object message, Exception exception)
        {
            Init();
            if (log.IsFatalEnabled)
            {
                EnqueueMessage(new clsMessageLog(message, exception, EnumTypeLog.Fatal));
                RaiseEventLogger(message, exception, EnumTypeLog.Fatal);
                SendMail(message, exception, EnumTypeLog.Fatal, "");
            }
        }


    }
}

namespace TransferTessere
{
    /// <summary>
    /// Level of a log message. LogInfo and NotifyMail name the services' START and STOP mails.
    /// </summary>
    public enum EnumTypeLog
    {
        Debug,
        Info,
        Warning,
        Error,
        Fatal,
        LogInfo,
        NotifyMail
    }

    /// <summary>
    /// Delegate of clsLogger.LoggerEvent: the message, its exception (or null) and its level.
    /// </summary>
    public delegate void clsLoggerEventHandler(object message, System.Exception exception, EnumTypeLog TypeLog);
}

namespace MelbeLia
{
    /// <summary>
    /// Declared in rising severity, Trace = 0 to Fatal = 5, the same ordinals NLog uses, so
    /// comparisons and conversions by value depend on this order.
    /// </summary>
    public enum LogLevel
    {
        Trace,
        Debug,
        Info,
        Warning,
        Error,
        Fatal
    }
}

namespace MelbeLia
{
    /// <summary>
    /// Display class of an event; EventInfo.Colors gives each class its colours. Native means the
    /// class the packet's type gives.
    /// </summary>
    public enum EventClasses
    {
        Native,
        Startup,
        Alarm,
        Trouble,
        Prealarm,
        Supervisory,
        ReturnToNormal,
        UserAction,
        Information,
        Releasing,
        ReleaseValve
    }
}

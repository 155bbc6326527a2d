namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// NumOfTypes counts the real members and is not a component itself; keep it last.
    /// </summary>
    public enum WantedComponent : int
    {
        Explorer = 0,
        Inspector = 1,
        Any = 2,
        NumOfTypes = 3,

        // The names Chronos (063) gives: any window, and the explorer showing a calendar.
        None = Any,
        Calendar = Explorer,
        // The sidebar's name for any Outlook client window (explorer or inspector).
        ExifClient = Any,
    }
}

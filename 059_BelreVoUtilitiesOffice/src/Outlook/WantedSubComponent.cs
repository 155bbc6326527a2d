namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// NumOfTypes counts the real members and is not a subcomponent; keep it last.
    /// </summary>
    public enum WantedSubComponent : int
    {
        Window = 0,
        Editor = 1,
        Any = 2,
        NumOfTypes = 3,

        // The name Chronos (063) gives the window that lists the items.
        List = Window,
        // The sidebar's name for it.
        ExplorerContentPanel = Window,
        All = Any,
    }
}

namespace DMUtilities
{
    /// <summary>
    /// How a click changes a selection of pictures, numbered as the modifier keys give it
    /// (Control.ModifierKeys / 65536): none replaces, Shift appends, Control subtracts, Shift+Control extends.
    /// </summary>
    public enum SelectionState
    {
        eReplace = 0,
        eAppend = 1,
        eSubtract = 2,
        eExtend = 3
    }
}

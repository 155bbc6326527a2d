namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// This is an enum to represent the office application an action is for
    /// </summary>
    public enum OfficeSelectionApplication
    {
        /// <summary>
        /// Excel is 0, the default value.
        /// </summary>
        Excel = 0,
        PowerPoint,
        Outlook,
        Word,
        Agnostic
    }
}

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// Where a document is opened.
    /// </summary>
    public enum TargetControlType
    {
        /// <summary>
        /// Values are explicit, so keep existing numbers when adding members; stored or compared
        /// integers rely on them.
        /// </summary>
        SameTab = 0,
        NewTab = 1,
        NewWindow = 2,
    }
}

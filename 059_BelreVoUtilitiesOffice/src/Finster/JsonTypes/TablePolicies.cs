namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// How a table operation treats what it is not told to change.
    /// </summary>
    internal class TablePolicies
    {
        public bool? PreserveUnspecifiedFormatting { get; set; }
    }
}

namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// Cell properties to set on the cells that the target names.
    /// </summary>
    internal class TableStyleUpdate
    {
        public TableStyleTarget Target { get; set; }
        public TableCellProperties Set { get; set; }
    }
}

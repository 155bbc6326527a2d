namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// New text for one cell; row and column are zero-based.
    /// </summary>
    internal class TableTextUpdate
    {
        public int Row { get; set; }
        public int Col { get; set; }
        public string Text { get; set; }
    }
}

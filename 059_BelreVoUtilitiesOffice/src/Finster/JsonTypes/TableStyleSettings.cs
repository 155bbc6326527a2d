namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// A table style by name and which of its parts are highlighted or banded.
    /// </summary>
    internal class TableStyleSettings
    {
        public string Style { get; set; }
        public bool? IsFirstRowHightlighted { get; set; }
        public bool? IsFirstColumnHighlighted { get; set; }
        public bool? IsLastRowHightlighted { get; set; }
        public bool? IsLastColumnHighlighted { get; set; }
        public bool? AreRowsBanded { get; set; }
        public bool? AreColumnsBanded { get; set; }
    }
}

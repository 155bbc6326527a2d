namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    /// <summary>
    /// One border of a cell: a hex color and a weight in points.
    /// </summary>
    internal class BorderAttributes
    {
        public string Color { get; set; }
        public float? Weight { get; set; }
    }
}

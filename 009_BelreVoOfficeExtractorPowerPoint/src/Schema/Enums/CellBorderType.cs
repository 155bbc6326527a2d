namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Border type enum that maps to Excel XmlValue
    /// </summary>
    public enum CellBorderType
    {
        /// <summary>
        /// Default numbering starting at 0; Unknown is the fallback for unmapped borders.
        /// </summary>
        Bottom,
        DiagonalDown,
        DiagonalUp,
        Left,
        Right,
        Top,
        Unknown
    }
}

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// LineFormat.BeginArrowheadWidth / EndArrowheadWidth (PowerPoint.MsoArrowheadWidth).
    /// </summary>
    public enum LineArrowheadWidth
    {
        /// <summary>
        /// Explicit values follow the arrowhead constants shown; -2 marks mixed widths, and 0 is
        /// Unknown.
        /// </summary>
        Unknown = 0,
        Mixed = -2,   // msoArrowheadWidthMixed
        Narrow = 1,   // msoArrowheadNarrow
        Medium = 2,   // msoArrowheadMedium
        Wide = 3      // msoArrowheadWide
    }
}

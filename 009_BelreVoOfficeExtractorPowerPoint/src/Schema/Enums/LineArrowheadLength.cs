namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// LineFormat.BeginArrowheadLength / EndArrowheadLength (PowerPoint.MsoArrowheadLength).
    /// </summary>
    public enum LineArrowheadLength
    {
        /// <summary>
        /// Explicit values follow the arrowhead constants shown; Unknown is 0, so
        /// default-initialised values read as Unknown.
        /// </summary>
        Unknown = 0,
        Mixed = -2,   // msoArrowheadLengthMixed
        Short = 1,    // msoArrowheadShort
        Medium = 2,   // msoArrowheadMedium
        Long = 3      // msoArrowheadLong
    }
}

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// LineFormat.BeginArrowheadStyle / EndArrowheadStyle (PowerPoint.MsoArrowheadStyle).
    /// </summary>
    public enum LineArrowheadStyle
    {
        /// <summary>
        /// None is 1, not 0; 0 is reserved for Unknown, so a default value never reads as "no
        /// arrowhead".
        /// </summary>
        None = 1,       // msoArrowheadNone
        Triangle = 2,   // msoArrowheadTriangle
        Open = 3,       // msoArrowheadOpen
        Stealth = 4,    // msoArrowheadStealth
        Diamond = 5,    // msoArrowheadDiamond
        Oval = 6,       // msoArrowheadOval
        Mixed = -2,     // msoArrowheadStyleMixed
        Unknown = 0
    }
}

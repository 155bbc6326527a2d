namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// TextFrameFormat.Orientation of the text frame and PageSetup.NotesOrientation / SlideOrientation.
    /// </summary>
    public enum Orientation
    {
        /// <summary>
        /// Default numbering starting at 0; values are mapped by name rather than by the host's
        /// numbers.
        /// </summary>
        Mixed,
        Horizontal,
        Vertical,
        Unknown
    }
}

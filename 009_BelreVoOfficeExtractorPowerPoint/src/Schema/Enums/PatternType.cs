/*
 * Lists fill and line patterns. Mixed is not first here, so default(PatternType), the value of any
 * unset field, is Pattern5Percent (0), which is a real pattern rather than Mixed or Unknown.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// FillFormat.Pattern and LineFormat.Pattern.
    /// </summary>
    public enum PatternType
    {
        /// <summary>
        /// Default numbering starting at 0; values are mapped by name rather than by the host's
        /// numbers.
        /// </summary>
        Pattern5Percent,
        /// <summary>
        /// The percentage members take 0 through 11 in order, so Pattern10Percent is 1 and
        /// Pattern90Percent is 11. The number does not carry the percentage.
        /// </summary>
        Pattern10Percent,
        Pattern20Percent,
        Pattern25Percent,
        Pattern30Percent,
        Pattern40Percent,
        Pattern50Percent,
        Pattern60Percent,
        Pattern70Percent,
        Pattern75Percent,
        Pattern80Percent,
        Pattern90Percent,
        Cross,
        DarkDownwardDiagonal,
        DarkHorizontal,
        DarkUpwardDiagonal,
        DarkVertical,
        DashedDownwardDiagonal,
        DashedHorizontal,
        DashedUpwardDiagonal,
        DashedVertical,
        DiagonalBrick,
        DiagonalCross,
        Divot,
        DottedDiamond,
        DottedGrid,
        DownwardDiagonal,
        Horizontal,
        HorizontalBrick,
        LargeCheckerBoard,
        LargeConfetti,
        LargeGrid,
        LightDownwardDiagonal,
        LightHorizontal,
        LightUpwardDiagonal,
        LightVertical,
        /// <summary>
        /// Mixed sits among the named patterns at 36, so code that looks for it must compare
        /// against the member, not test for zero.
        /// </summary>
        Mixed,
        NarrowHorizontal,
        NarrowVertical,
        OutlinedDiamond,
        Plaid,
        Shingle,
        SmallCheckerboard,
        SmallConfetti,
        SmallGrid,
        SolidDiamond,
        Sphere,
        Trellis,
        UpwardDiagonal,
        Vertical,
        Wave,
        Weave,
        WideDownwardDiagonal,
        WideUpwardDiagonal,
        ZigZag,
        /// <summary>
        /// Unknown comes last at 55.
        /// </summary>
        Unknown
    }
}

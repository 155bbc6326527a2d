/*
 * Underline styles numbered from 0 in order; the default is Never, not None.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Font.UnderlineStyle.
    /// </summary>
    public enum UnderlineStyle
    {
        Never,
        Words,
        Single,
        Double,
        Heavy,
        Dotted,
        DottedHeavy,
        Dash,
        DashHeavy,
        DashLong,
        DashLongHeavy,
        DotDash,
        DotDashHeavy,
        DotDotDash,
        DotDotDashHeavy,
        Wavy,
        WavyHeavy,
        WavyDouble,
        /// <summary>
        /// Mixed is 18 and None is 19, both after Never and every line style.
        /// </summary>
        Mixed,
        None
    }
}

/*
 * Names the dash styles of a line; the members are numbered from 0 in the order written.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// LineFormat.DashStyle.
    /// </summary>
    public enum LineDashStyleType
    {
        Mixed,
        Solid,
        SquareDot,
        RoundDot,
        Dash,
        DashDot,
        DashDotDot,
        LongDash,
        LongDashDot,
        LongDashDotDot,
        SysDash,
        SysDot,
        SysDashDot,
        /// <summary>
        /// Written last, so Unknown is numbered 13.
        /// </summary>
        Unknown
    }
}

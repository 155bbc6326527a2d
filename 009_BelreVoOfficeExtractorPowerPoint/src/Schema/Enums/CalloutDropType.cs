/*
 * Lists callout drop positions; implicit numbering makes CalloutDropBottom zero, so an unassigned
 * value reads as bottom, not Unknown.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// CalloutFormat.Accent.
    /// </summary>
    public enum CalloutDropType
    {
        CalloutDropBottom,
        CalloutDropCenter,
        CalloutDropCustom,
        CalloutDropMixed,
        CalloutDropTop,
        Unknown
    }
}

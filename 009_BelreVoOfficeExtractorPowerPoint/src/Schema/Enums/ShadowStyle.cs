/*
 * Shadow styles numbered from 0; Mixed is the default, Unknown is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// ShadowFormat.Style.
    /// </summary>
    public enum ShadowStyle
    {
        Mixed,
        InnerShadow,
        OuterShadow,
        Unknown
    }
}

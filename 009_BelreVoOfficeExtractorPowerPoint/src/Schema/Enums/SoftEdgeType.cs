/*
 * Soft-edge kinds: Mixed is 0 and the default, and Type1 to Type6 run 2 to 7.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// SoftEdgeFormat.Type.
    /// </summary>
    public enum SoftEdgeType
    {
        Mixed,
        None,
        Type1,
        Type2,
        Type3,
        Type4,
        Type5,
        Type6,
        Unknown
    }
}

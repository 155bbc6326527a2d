/*
 * Lists connector line shapes; Straight is zero and so the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    public enum ConnectorType
    {
        Straight,
        Elbow,
        Curve,
        Mixed,
        Unknown,
    }
}

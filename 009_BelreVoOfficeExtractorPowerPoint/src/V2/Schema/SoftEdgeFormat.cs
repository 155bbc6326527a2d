/*
 * Soft edge effect, stored as a radius and a soft edge type.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class SoftEdgeFormat
    {
        public float? Radius { get; set; }

        public SoftEdgeType? Type { get; set; }
    }
}

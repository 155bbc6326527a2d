/*
 * Connector endpoints: for each end, whether it is attached, the attached shape as an
 * OfficeExtractorShapeRef, and the connection site index, plus the connector type.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using OfficeExtractor.PowerPoint.Core.Filtering;

    public class ConnectorFormat
    {
        public bool? BeginConnected { get; set; }
        public OfficeExtractorShapeRef BeginConnectedShape { get; set; }
        public int? BeginConnectionSite { get; set; }
        public bool? EndConnected { get; set; }
        public OfficeExtractorShapeRef EndConnectedShape { get; set; }
        public int? EndConnectionSite { get; set; }
        public ConnectorType? Type { get; set; }
    }
}

/*
 * Describes how a connector attaches at each end, with a connected flag, the Shape reached and a
 * connection site index, plus the connector type.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ConnectorFormat
{
    public bool? BeginConnected { get; set; }

    public Shape BeginConnectedShape { get; set; }

    public int? BeginConnectionSite { get; set; }

    public bool? EndConnected { get; set; }

    public Shape EndConnectedShape { get; set; }

    public int? EndConnectionSite { get; set; }

    public ConnectorType? Type { get; set; }
}

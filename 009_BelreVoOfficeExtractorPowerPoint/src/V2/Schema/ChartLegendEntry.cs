/*
 * Identifies one legend entry solely by a nullable index.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartLegendEntry
{
    public int? Index { get; set; }
}

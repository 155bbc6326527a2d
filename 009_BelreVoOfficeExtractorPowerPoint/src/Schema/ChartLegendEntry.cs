/*
 * A legend entry, recorded only by its nullable index.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    public class ChartLegendEntry
    {
        public int? Index { get; set; }
    }
}

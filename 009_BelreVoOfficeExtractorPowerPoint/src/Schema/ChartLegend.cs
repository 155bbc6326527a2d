/*
 * Legend placement and layout flag, plus its entries as a concrete List rather than an IList.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class ChartLegend
    {
        public ChartLegendPosition? Position { get; set; }
        public bool? IncludeInLayout { get; set; }
        public List<ChartLegendEntry> Entries { get; set; }
    }
}

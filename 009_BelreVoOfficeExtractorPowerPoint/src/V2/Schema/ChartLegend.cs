/*
 * Legend placement, a layout flag and its entries; Entries is a concrete List, unlike the IList
 * fields elsewhere.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class ChartLegend
{
    public ChartLegendPosition? Position { get; set; }

    public bool? IncludeInLayout { get; set; }

    public List<ChartLegendEntry> Entries { get; set; }
}

/*
 * Chart title reduced to its text; no font or position is kept.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
 
    public class ChartTitle
    {
        public string Text { get; set; }

     }
}

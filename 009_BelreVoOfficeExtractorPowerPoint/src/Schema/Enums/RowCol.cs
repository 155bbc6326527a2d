/*
 * Which way a chart plots its data: Rows is 0 and the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Chart.PlotBy.
    /// </summary>
    public enum RowCol
    {
        Rows,
        Columns,
        Unknown
    }
}

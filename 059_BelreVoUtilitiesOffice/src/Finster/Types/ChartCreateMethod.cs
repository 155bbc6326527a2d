/*
 * Picks the chart creation method; Atomic is 0, Legacy is 1.
 */
namespace BelreVo.Utilities.Office.Finster.Types
{
    public enum ChartCreateMethod
    {
        Atomic = 0,
        Legacy = 1
    }
}

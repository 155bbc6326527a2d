/*
 * Maps four chart types to the file names of their prototype documents, whose extensions differ;
 * every other ChartType value gives an empty string, never null.
 */
namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    public static class ChartTypeEnumExtensions
    {
        public static string GetPrototypeDocumentName(this ChartType thisParam)
        {
            switch (thisParam)
            {
                case ChartType.ECONOMIC_ANALYSIS: return "Economic Analysis.ICS_CHART";
                case ChartType.VALUATION: return "Valuation Scenario.json";
                case ChartType.YIELD_CURVE: return "YieldCurve.json";
                case ChartType.PRICE: return "IntradayPricePrototype.ics_chart";
                default: return string.Empty;
            }
        }
    }
}

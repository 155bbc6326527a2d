namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <summary>
    /// A data structure for holding the identifiers which can be configured on a spread chart.
    /// </summary>
    public class SpreadChartIdentifiers : ChartIdentifiers
    {
        /// <summary>
        /// Gets the comparison ticker.
        /// </summary>
        public string ComparisonTicker;

        /// <summary>
        /// Gets state of the graph all mode.
        /// </summary>
        public bool? IsGraphAllMode;
    }
}

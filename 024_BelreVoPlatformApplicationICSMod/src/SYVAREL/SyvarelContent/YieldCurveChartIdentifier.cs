namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <summary>
    /// A data structure with the identifiers which can be configured on a yield curve chart.
    /// </summary>
    public class YieldCurveChartIdentifier : ChartIdentifiers
    {
        /// <summary>
        /// Gets the state of the graph all mode.
        /// </summary>
        public bool? IsGraphAllMode;
    }
}

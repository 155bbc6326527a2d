namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Describes the source for the chart updates that we receive
    /// </summary>
    public enum PropertyUpdateSource
    {
        /// <summary>
        /// Indicates that the chart properties are updated by the styleset. We use this when adding a series
        /// </summary>
        STYLESET_CHANGE,

        /// <summary>
        /// Indicates that some other external change to the chart is occurring. For instance an external event such as MouseUp from the underlying charts (which we receive due to the caching of chart settings)
        /// </summary>
        CHART_CHANGE,

        /// <summary>
        /// Indicates that the chart is being changed by a Formatter addition
        /// </summary>
        FORMATTER_CHANGE,

        /// <summary>
        /// indicates that the chart is being changed by a transformation
        /// </summary>
        ADD_SERIES
    }
}

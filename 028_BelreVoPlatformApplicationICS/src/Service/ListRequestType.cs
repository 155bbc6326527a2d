namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// List request type.
    /// </summary>
    public enum ListRequestType
    {
        Charts,
        Chartlists,
        /// <summary>
        /// ChartsChartlists asks for both kinds, not a bit union of the other two.
        /// </summary>
        ChartsChartlists
    }
}

using BelreVo.Platform.Application.ICS.Application.Exporting;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Proxies;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Enumeration for states a plot can be in.
    /// Useful since our charting app waits for plot-related operations to complete
    /// before allowing the user to perform additional operations.
    /// </summary>
    public enum PlotState { Normal, HasPendingOperations };
}

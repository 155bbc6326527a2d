using BelreVo.Platform.Application.ICS.Application.Exporting;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartSettings.Plot;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Service.Hosts;
using BelreVo.Platform.Application.ICS.Service.Logging;
using BelreVo.Platform.Application.ICS.Ui;

using SharpVectors.Converters;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// Enumeration for states a plot can be in.
    /// Useful since our charting app waits for plot-related operations to complete
    /// before allowing the user to perform additional operations.
    /// </summary>
    public enum PlotState { Normal, HasPendingOperations };
}

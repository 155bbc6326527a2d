using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Zoom plot proxy contains zoom extents
    /// </summary>
    public class ZoomPlotProxy : PlotProxy
    {
        /// <summary>
        /// Bound property containing current extent information
        /// </summary>
        private readonly BoundProperty<ZoomExtents> _zoomExtents;

        /// <summary>
        /// Model object to handle zoom functionality. Initialized in this proxy.
        /// </summary>
        private readonly ZoomPlot _zoomPlot; 

        /// <summary>
        /// The current extents (read only). To change extents use the SetZoomExtentsAsync method.
        /// </summary>
        public ZoomExtents ZoomExtents
        {
            // Reads the bound copy, which may lag a pending SetZoomExtentsAsync until the model
            // raises its change.
            get { return _zoomExtents.Value; }
        }

        /// <summary>
        /// Sets the start and end date extents for this plot. Do not set directly, instead this setter wraps
        /// this complex action in a Task that can be awaited on.
        /// </summary>
        /// <param name="zoomExtents">zoom extents</param>
        /// <returns>Task to await on</returns>
        public Task SetZoomExtentsAsync(ZoomExtents zoomExtents)
        {
            // Zooming does not mark the chart dirty, so changing extents alone never prompts a
            // save.
            return NonChartDirtyActionOnModelThread(() => _zoomPlot.ZoomExtents = zoomExtents);   
        }

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="plot">model plot</param>
        /// <param name="coordinator">coordinator</param>
        /// <param name="proxyFactory">Proxy factory</param>
        public ZoomPlotProxy(ZoomPlot plot, ICoordinator coordinator, IProxyFactory proxyFactory) :
            base(plot, coordinator, proxyFactory)
        {
            // The binding name must match the model property name exactly or the value never
            // updates.
            _zoomExtents = BindProperty<ZoomExtents>("ZoomExtents", plot);
            // Writes go through this model reference on the model thread, never through the bound
            // copy.
            _zoomPlot = plot; 
        }
    }
}

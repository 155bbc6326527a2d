using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions
{
    /// <summary>
    /// ViewModel for a <see cref="ZoomPlotProxy"/>.
    /// </summary>
    public class ZoomPlotViewModel : PlotViewModel
    {
        /// <summary>
        /// Constructs a model for a new zoom plot view model.
        /// </summary>
        public ZoomPlotViewModel(IServiceProvider services, PlotOptionsViewModel parent, ZoomPlotProxy plot) : base(services, parent, plot)
        {
        }

        /// <summary>
        /// A zoom plot cannot be deleted.
        /// </summary>
        public override bool CanDelete { get { return false; } }

        /// <summary>
        /// Series cannot be added to a zoom plot.
        /// </summary>
        public override bool CanAddSeries { get { return false; } }
    }
}

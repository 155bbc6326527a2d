using System;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    /// Represents a drawing tool ViewModel which facilitates the addition and removal of
    /// crosshair highlights.
    /// </summary>
    public sealed class CrosshairsToolViewModel : DrawingToolViewModel {
        /// <summary>
        /// Used only during construction, to read whether crosshairs were active in the state.
        /// </summary>
        private readonly ControllerStateWrapper _State;

        /// <summary>
        /// Constructs a new <see cref="CrosshairsToolViewModel"/> which will
        /// be configured to work with the specified services. 
        /// </summary>
        /// <param name="services">Services that may be used by this instance.</param>
        /// <param name="toolManager">Tool manager instance.</param>
        /// <param name="chart">Chart.</param>
        public CrosshairsToolViewModel(IServiceProvider services, DrawingToolManagerProxy toolManager, ChartProxy chart)
            : base(services, toolManager, DrawingTools.Crosshairs, chart) {
            // Services is the base class copy of the provider; GetServiceOrThrow fails
            // construction if the resource manager is missing.
            _State = new ControllerStateWrapper(
                Services.GetService<Model.State>(),
                Services.GetServiceOrThrow<Model.IStaticResourceManager>()
                );
            // The tool opens in the same active or inactive condition that the state records.
            IsActive = _State.IsCrosshairActive;
        }
    }
}

using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using Diag = System.Diagnostics;

using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Proxy for thread marshalling of drawings.
    /// </summary>
    public class DrawingSeriesProxy : SeriesProxy
    {
        private readonly DrawingSeries _series;
        private readonly DrawingTools _toolType;

        public DrawingSeriesProxy(DrawingSeries series, ICoordinator coordinator, IProxyFactory proxyFactory) : base(series, coordinator, proxyFactory)
        {
            this._series = series;
            // The tool type is read once at construction and then served from the proxy without a
            // trip to the model thread.
            this._toolType = this._series.DrawingData.ToolType;
        }

        #region Public Properties

        /// <summary>
        /// The type of drawing tool used to create the series
        /// </summary>
        public DrawingTools ToolType
        {
            get { return this._toolType; }
        }
        #endregion

        /// <summary>
        /// Get the configuration options that are available for this drawing series.
        /// </summary>
        /// <returns>The configure points strategy to configure this drawing series.</returns>
        public Task<ConfigurationOption[]> GetConfigurationOptionsAsync()
        {
            // Read-only query, so it is scheduled without dirtying the chart.
            return Coordinator.ScheduleOnModel(() => this._series.GetConfigurationOptions().ToArray(), TaskCreationOptions.None);
        }

        /// <summary>
        /// Update the attributes of this drawing series.
        /// </summary>
        /// <param name="options">The configuration options to apply to this drawing series.</param>
        public Task ApplyConfigurationOptions(IEnumerable<ConfigurationOption> options)
        {
            Diag.Contracts.Contract.Requires(options != null, "options != null");
            // The options are copied to an array before scheduling so later changes to the
            // caller's sequence cannot affect what the model thread applies.
            return this.ChartDirtyActionOnModelThread(() => this._series.ApplyConfigurationOptionsAttributesToFdsChart(options.ToArray()));
        }
    }
}

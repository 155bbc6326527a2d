/*
 * Lets a chart's Price Change Monitor top panel be opened or closed as an application parameter.
 * IsOpen mirrors the model's DoesUserWantTopPanelOpen flag and only that binding sets it.
 * ShouldOpen is the requested state, which ApplyCoreAsync sends to the chart. IsSupported follows
 * the chart type behavior and is true only when the top panel plugin is the Price Change Monitor.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
using General;
using General.ChartTypeBehavior;
using Model.Proxies;
using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// Provides control over the Price Change Monitor in Interactive Charts
    /// </summary>
    public class PriceChangeMonitorParameter : ChartParameter
    {
        private bool _isOpen;
        private bool _shouldOpen;

        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.pcm", ParameterScope.Chart, ParameterResources.PriceChangeMonitor_Name);

        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        private PriceChartProxy PriceChart
        {
            get { return Chart as PriceChartProxy; }
        }

        /// <summary>
        /// Is the Price Change Monitor currently open in the chart?
        /// </summary>
        public bool IsOpen
        {
            get { return _isOpen; }
            // Private setter: only the model binding in the constructor changes it.
            private set { SetProperty(ref _isOpen, value); }
        }

        /// <summary>
        /// Should the Price Change Monitor open in the chart?
        /// </summary>
        public bool ShouldOpen
        {
            get { return _shouldOpen; }
            set { SetProperty(ref _shouldOpen, value); }
        }

        #region Helpers

        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            // A null behavior keeps the previous IsSupported value.
            if (behavior != null)
                IsSupported = behavior.TopPanelPlugin == TopPanelPlugins.PriceChangeMonitor;
        }

        #endregion

        public PriceChangeMonitorParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            Chart.WeakBind(this, c => c.ChartTypeBehavior, UpdateChartBehavior);
            Chart.WeakBind(this, c => c.DoesUserWantTopPanelOpen, isOpen => IsOpen = isOpen);
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            // No comparison with IsOpen is made first, so the request is sent on every apply, even
            // when the panel is already in that state.
            return Chart.SetDoesUserWantTopPanelOpenAsync(ShouldOpen);
        }
    }
}

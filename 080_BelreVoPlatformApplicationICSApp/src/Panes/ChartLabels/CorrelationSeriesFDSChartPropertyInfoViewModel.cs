using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartLabels
{
    /// <summary>
    /// View model for a correlation mode fds chart property info item
    /// </summary>
    public class CorrelationSeriesFdsChartPropertyInfoViewModel : SeriesFdsChartPropertyInfoViewModel
    {
        readonly BoundProperty<CorrelationModeType> _correlationMode;
        /// <summary>
        /// Resolves to null when the base proxy is not a CorrelSeriesPropertyInfoProxy; the
        /// constructor only ever receives that type, so the cast holds for instances built through
        /// it.
        /// </summary>
        CorrelSeriesPropertyInfoProxy _correlSeriesPropertyInfoProxy => SeriesPropertyInfoProxy as CorrelSeriesPropertyInfoProxy;

        /// <summary>
        /// Get the desired correlation mode for this series
        /// </summary>
        public CorrelationModeType CorrelationMode
        {
            get { return _correlationMode.Value; }
            set
            {
                // The setter does not store the value locally; the getter reflects the new mode
                // only after the proxy raises the bound property change.
                _correlSeriesPropertyInfoProxy.SetCorrelationModeTypeAsync(value);
            }
        }

        public CorrelationSeriesFdsChartPropertyInfoViewModel(IServiceProvider services, ChartProxy chartProxy, CorrelSeriesPropertyInfoProxy cspip) : base(services, chartProxy, cspip)
        {
            // Bind properties that come from the model
            _correlationMode = BindProperty<CorrelationModeType>(CorrelSeriesFdsChartPropertyInfo.CorrelationModePropertyName, _correlSeriesPropertyInfoProxy);

            // Register for the value changed event so that we can issue a UpdatePropertiesOnly when the value changes
            _correlationMode.ValueChanged += (sender, args) =>
            {
                // A mode change on a disabled stat does not refresh the chart, since the stat is
                // not shown; enabling it later refreshes through the base class handler.
                if (IsEnabled)
                {
                    ChartProxy.UpdatePropertiesOnlyAsync();
                }
            };

        }

    
    }
}

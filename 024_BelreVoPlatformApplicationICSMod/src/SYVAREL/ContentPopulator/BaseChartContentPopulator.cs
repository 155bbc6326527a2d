using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using System;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
    /// <summary>
    /// Base class for all populators set the chart context based on the chart content.
    /// </summary>
    internal abstract class BaseChartContentPopulator
    {
        private readonly ICS_Chart _currentChart;
        private readonly BaseChartContent _chartContent;

        /// <summary>
        /// The service provider of the chart context SP.
        /// </summary>
        protected readonly IServiceProvider Services;

        /// <summary>
        /// Initializes a new instance of the <see cref="BaseChartContentPopulator"/> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="services">The services.</param>
        /// <param name="chartContent">The chart content.</param>
        protected BaseChartContentPopulator(ICS_Chart chart, IServiceProvider services, BaseChartContent chartContent)
        {
            Contract.Requires(chart != null);
            Contract.Requires(services != null);
            Contract.Requires(chartContent != null);

            _chartContent = chartContent;
            _currentChart = chart;
            Services = services;
        }

        /// <summary>
        /// Populates the chart content.
        /// </summary>
        public void PopulateChartContent()
        {
            // Attributes are applied before variables and type-specific settings, so the later
            // steps see the user attributes already in place.
            PopulateAttributes();

            // Each display option is copied only when the file gave it, so the chart keeps its
            // current value otherwise.
            if (_chartContent.PrimaryYAxis.HasValue)
            {
                _currentChart.PrimaryYAxisPosition = _chartContent.PrimaryYAxis.Value;
            }

            if (_chartContent.StatsDisplayType != null)
            {
                _currentChart.StatsDisplayMode = _chartContent.StatsDisplayType.Value;
            }

            if (_chartContent.LabelPosition != null)
            {
                _currentChart.LabelPos = _chartContent.LabelPosition.Value;
            }

            // Variables are passed on unconditionally; derived ExtractVariables calls remove the
            // type-specific keys they handle, such as varSD, from this dictionary.
            _currentChart.SetVariables(_chartContent.Variables);

            // Populate chart type specific content
            PopulateChartTypeContent();

            // An empty file leaves the chart clean, so merely opening it does not count as a
            // change.
            if (!_chartContent.IsEmpty())
            {
                // The chart should be marked dirty since the chart was configured with the SYVAREL settings.
                _currentChart.SetChartDirty();
            }
        }

        /// <summary>
        /// When implemented in a derived class, performs population based on the specific chart type (e.g. Historical).
        /// </summary>
        protected abstract void PopulateChartTypeContent();

        /// <summary>
        /// Populates the attributes and kv pairs specified on the chartElement. 
        /// </summary>
        private void PopulateAttributes()
        {
            // With no attributes, neither the cached object attributes nor the chart wrapper are
            // touched.
            if (_chartContent.Attributes.Any())
            {
                // Cache attributes on ICS_Chart object
                _currentChart.ObjectAttributes.SetUserAttributes(_chartContent.Attributes);

                // Set attributes on the chart context
                Services.GetServiceOrThrow<IChartWrapper>().SetAttributes(
                    string.Empty,
                    BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS |
                    BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS,
                    _chartContent.Attributes);
            }
        }
    }
}

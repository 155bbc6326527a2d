using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using System;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
    /// <inheritdoc />
    /// <summary>
    /// Class for setting the chart context based on SYVAREL content for historical charts.
    /// </summary>
    internal class HistoricalChartContentPopulator : BaseChartContentPopulator
    {
        private readonly ICS_PriceChart _pChart;
        private readonly HistoricalChartContent _pChartContent;

        /// <summary>
        /// Initializes a new instance of the <see cref="HistoricalChartContentPopulator"/> class.
        /// </summary>
        /// <param name="chart">The chart.</param>
        /// <param name="services">The services.</param>
        /// <param name="chartContent">Content of the chart.</param>
        public HistoricalChartContentPopulator(ICS_Chart chart, IServiceProvider services, BaseChartContent chartContent)
            : base(chart, services, chartContent)
        {
            // Both casts below depend on these preconditions; a different chart or content type
            // would throw InvalidCastException.
            Contract.Requires(chart is ICS_PriceChart);
            Contract.Requires(chartContent is HistoricalChartContent);

            _pChart = (ICS_PriceChart)chart;
            _pChartContent = (HistoricalChartContent)chartContent;
        }

        /// <inheritdoc />
        /// <remarks>Historical chart content contains the following information not contained in base:
        /// Starting Date
        /// Ending Date
        /// Frequency
        /// Currency
        /// Identifiers
        /// </remarks>
        protected override void PopulateChartTypeContent()
        {
            if (_pChartContent.StartDate != null)
            {
                _pChart.SetStartDate(_pChartContent.StartDate);
            }

            if (_pChartContent.EndDate != null)
            {
                _pChart.SetEndDate(_pChartContent.EndDate);
            }

            if (_pChartContent.Frequency != null)
            {
                _pChart.Frequency = (_pChartContent.Frequency);
            }

            if (_pChartContent.Currency != null)
            {
                _pChart.SetCurrency(_pChartContent.Currency);
            }

            // The cast assumes Identifiers holds HistoricalChartIdentifiers; a null value would
            // throw inside SetIdentifierState.
            SetIdentifierState((HistoricalChartIdentifiers)_pChartContent.Identifiers);

            // Plot content is matched to existing plots by position, so the first content fills
            // the first plot, and so on.
            int i = 0;
            foreach (PlotContent content in _pChartContent.PlotChildren)
            {
                ICS_Plot plotToUse;
                // With 3 plot contents and 1 existing plot, plots 0 is reused and two new ones are
                // added; extra existing plots are left unchanged.
                if (i < _pChart.Plots.Count)
                {
                    plotToUse = _pChart.Plots[i];
                }
                else
                {
                    // We may need more plots than the default plot.
                    // new charts only come with 1 plot.
                    plotToUse = _pChart.AddNewPlot("ICS Plot", false);
                }

                PlotContentPopulator.PopulateWithContent(plotToUse, _pChart, Services, content);
                ++i;
            }
        }

        /// <summary>
        /// Sets the state of the non-SYVAREL identifier related state to the historical chart.
        /// </summary>
        /// <param name="ids">The Historical Chart Identifiers</param>
        private void SetIdentifierState(HistoricalChartIdentifiers ids)
        {
            // A null ticker list leaves the comparison benchmarks unchanged, while an empty list
            // replaces them with none.
            if (ids.ComparisonTicker != null)
            {
                var benchmarks = ids.ComparisonTicker.Select(
                    Model.Benchmarks.BenchmarkIdentifiersManager.CreateTickerBenchmark).ToList();
                _pChart.SetCompBenchmarkIdentifiers(
                    benchmarks,
                    Model.Benchmarks.TickersChangedRemovalType.None);
            }

            if (ids.IsGraphAllMode != null)
            {
                _pChart.SetIsGraphAllMode(ids.IsGraphAllMode.Value);
            }
        }
    }
}

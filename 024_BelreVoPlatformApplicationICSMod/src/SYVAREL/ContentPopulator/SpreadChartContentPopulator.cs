/*
 * Fills in the spread-chart part of chart content, overriding the chart-type step of
 * BaseChartContentPopulator. Start date, end date, frequency and spread option are copied onto the
 * chart only when set. The content's identifiers then supply the comparison ticker, which becomes
 * the chart's only relative benchmark, and the graph-all flag.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.General;
using System;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentPopulator
{
    internal class SpreadChartContentPopulator : BaseChartContentPopulator
    {
        private readonly ICS_SpreadChart _sChart;
        private readonly SpreadChartContent _sChartContent;

        public SpreadChartContentPopulator( ICS_Chart chart, IServiceProvider services, BaseChartContent chartContent )
            : base( chart, services, chartContent )
        {
            // The casts below depend on these requirements. A chart or content of another type
            // makes its cast throw InvalidCastException.
            Contract.Requires( chart is ICS_SpreadChart );
            Contract.Requires( chartContent is SpreadChartContent );
            _sChart = (ICS_SpreadChart)chart;
            _sChartContent = (SpreadChartContent)chartContent;
        }

        protected override void PopulateChartTypeContent()
        {
            if (_sChartContent.StartDate != null)
            {
                _sChart.SetStartDate(_sChartContent.StartDate);
            }
            if (_sChartContent.EndDate != null)
            {
                _sChart.SetEndDate(_sChartContent.EndDate);
            }
            if (_sChartContent.Frequency != null)
            {
                _sChart.Frequency = _sChartContent.Frequency;
            }
            if (_sChartContent.SpreadOption != null)
            {
                _sChart.SetSpreadOption((SpreadOption)_sChartContent.SpreadOption);
            }
            // The identifiers are cast to SpreadChartIdentifiers. Content with another identifier
            // type throws here, after the dates, frequency and option have already been set.
            PopulateTickerState((SpreadChartIdentifiers)_sChartContent.Identifiers);
        }

        private void PopulateTickerState(SpreadChartIdentifiers ids)
        {
            if (ids.ComparisonTicker != null)
            {
                // Replaces any existing relative benchmarks with a single ticker benchmark. A null
                // ComparisonTicker leaves them as they were.
                _sChart.RelativeBenchmarks = new List<BenchmarkIdentifierInfo>
                                             {
                                                 BenchmarkIdentifiersManager.CreateTickerBenchmark(ids.ComparisonTicker)
                                             };
            }
            if (ids.IsGraphAllMode != null)
            {
                _sChart.SetIsGraphAllMode((bool)ids.IsGraphAllMode);
            }
        }

    }
}

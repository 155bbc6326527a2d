using System;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Frequency;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using SeriesFrequencySelectorViewModel = BelreVo.Platform.Application.ICS.Application.Frequency.SeriesFrequencySelectorViewModel;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// Object in the DateTabSeriesListViewModel that represents a series -
    /// contains data relevant to DateOptionsTab.
    /// </summary>
    public class DateTabSeriesListEntry : ViewModelBase
    {
        /// <summary>
        /// Series represented by this entry.
        /// </summary>
        /// <remarks>Sets internal visibility for use in searching for a series.</remarks>
        internal SeriesProxy Series => _series;

        /// <summary>
        /// 0-based index of the series in the series list
        /// </summary>
        public int Index => _index;

        /// <summary>
        /// Series description
        /// </summary>
        public string SeriesDescription => _seriesDescription.Value;

        /// <summary>
        /// Plot number of the series
        /// </summary>
        public int PlotNumber => _plotNumber.Value;

        /// <summary>
        /// Frequency selector built for this series and chart; its Apply pushes the selected
        /// frequency back to the series.
        /// </summary>
        public SeriesFrequencySelectorViewModel SeriesFrequency => _seriesFrequency;
        /// <summary>
        /// Space-separated ids of the series' source frequencies, computed once at construction and
        /// not refreshed afterwards.
        /// </summary>
        public string SourceFrequency => _sourceFrequency;

        /// <summary>
        /// ViewModels for each resampleMethod
        /// </summary>
        public ResampleMethodViewModel<ConversionMethods> ConversionMethodVM => _conversionMethod;
        public ResampleMethodViewModel<DistributionMethods> DistributionMethodVM => _distributionMethod;
        public ResampleMethodViewModel<NAHandling> NAHandlingMethodVM => _naHandlingMethod;
        
        /// <summary>
        /// Mirrors the chart type's ability to resample economic series, so the view can hide the
        /// three resample selectors when it is false.
        /// </summary>
        public bool DisplayResample => _chart.ChartTypeBehavior.CanResampleEconSeries;

        /// <summary>
        /// Index is the entry's position across all editable series of all user-modifiable plots,
        /// not within its own plot.
        /// </summary>
        internal DateTabSeriesListEntry(SeriesProxy series, PlotProxy plot, ChartProxy chart,
            int index, IServiceProvider services)
            : base(services)
        {
            Contract.Requires(null != series);    // Not yet localized as this is an outright coding error.
            Contract.Requires(null != plot);      // Not yet localized as this is an outright coding error.

            // Chart is not checked by a contract but is used by DisplayResample and by every child
            // view model, so a null chart fails later rather than here.
            _series = series;
            _index = index;
            _chart = chart;
            // Plot number and description are bound properties, so they follow later changes on
            // the plot and series.
            _plotNumber = BindProperty<int>("PlotNumber", plot);
            _seriesDescription = BindProperty<string>(ICS_Series.DescriptionPropertyName, series);
            _seriesFrequency = FrequencyIntefaceFactory.CreateSeriesFrequencySelector(series, chart, services);
            _sourceFrequency = string.Join(" ", _series.SourceFreqeuncies.Select(f => f.Id).ToArray());
            // Each resample view model snapshots the series' current method at construction; a
            // change is detected against that snapshot.
            _conversionMethod = new ResampleMethodViewModel<ConversionMethods>(series, chart, services);
            _distributionMethod = new ResampleMethodViewModel<DistributionMethods>(series, chart, services); ;
            _naHandlingMethod = new ResampleMethodViewModel<NAHandling>(series, chart, services); ;
        }

        private readonly int _index;
        private readonly SeriesProxy _series;
        private readonly ChartProxy _chart;
        private readonly BoundProperty<int> _plotNumber;
        private readonly BoundProperty<string> _seriesDescription; 
        private readonly SeriesFrequencySelectorViewModel _seriesFrequency;
        private readonly ResampleMethodViewModel<ConversionMethods> _conversionMethod;
        private readonly ResampleMethodViewModel<DistributionMethods> _distributionMethod;
        private readonly ResampleMethodViewModel<NAHandling> _naHandlingMethod;
        private string _sourceFrequency;
    }
}

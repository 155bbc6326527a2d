/*
 * Exposes a chart's FDS statistics settings to the view: a list of per-stat entries, a
 * show-custom-stats switch, decimal places and a date format. Getters read bound properties tied
 * to the chart's FdsStatsProxy, while setters forward new values to that proxy asynchronously
 * instead of storing them locally. The new value therefore shows up only once the bound property
 * raises ValueChanged. Every one of those change events asks the chart proxy to refresh its
 * properties only, and the edit flag for the custom list follows the show switch.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Property;


namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartLabels
{
    public class FdsStatsViewModel : ViewModelBase
    {
        private readonly FDSStatsSeriesPropertyInfoProxy _fdsStatsProxy;
        private readonly ChartProxy _chartProxy;
        private readonly TransformedCollectionProperty<SeriesFdsChartPropertyInfoProxy, SeriesFdsChartPropertyInfoViewModel> _customStats;
        private readonly BoundProperty<bool> _showCustomStats;
        private readonly BoundProperty<int> _statsDecimalPlaces;
        private readonly BoundProperty<string> _statsDateFormat;

        readonly ObservableProperty<bool> _canEditCustomStats;

        /// <summary>
        /// Fixed date format choices for the view; the same list instance is returned on every read
        /// of DateFormatOptions.
        /// </summary>
        readonly IEnumerable<string> _dateFormatOptions = new List<string>() { @"M/d/yyyy", @"d/M/yyyy", @"d.m.yyyy", @"dd-MMM-yyyy" };

        public IEnumerable<string> DateFormatOptions => _dateFormatOptions;
        public IEnumerable<int> DecimalPlacesOptions
        {
            // Builds a new array on each read, offering zero through six decimal places.
            get { return new int[] { 0, 1, 2, 3, 4, 5, 6 }; }
        }

        /// <summary>
        /// ChartProperty view models describing the FDS Stats the user wants the chart to compute.
        /// </summary>
        public System.Collections.Generic.IEnumerable<SeriesFdsChartPropertyInfoViewModel> CustomStats
        {
            get { return _customStats.Value; }
        }

        /// <summary>
        /// True if the chart is decorated with custom FDS Stats.
        /// </summary>
        public bool ShowCustomStats
        {
            get { return _showCustomStats.Value; }
            set
            {
                // Logs the usage before sending the value on, so the log records the request even
                // though the proxy call is not awaited.
                General.Utilities.LogUsageUtilities.TryLogAsJsonValue(General.Utilities.LogUsageUtilities.LogConstants.ChartOps, () => new { ShowCustomStats = new { New = value } });
                // The getter keeps returning the old value until the proxy reports the change back
                // through _showCustomStats.
                _fdsStatsProxy.SetShowCustomStatsAsync(value);
            }
        }

        /// <summary>
        /// gets or sets the number of decimal values for stat values
        /// </summary>
        public int StatsDecimalPlaces
        {
            get { return _statsDecimalPlaces.Value; }
            set { _fdsStatsProxy.SetStatsDecimalPlaceAsync(value); }
        }

        /// <summary>
        /// gets or sets the format for each stat value
        /// </summary>
        public string StatsDateFormat
        {
            get { return _statsDateFormat.Value; }
            set { _fdsStatsProxy.SetStatsDateFormatAsync(value); }
        }
        /// <summary>
        /// True if the custom stats list should be enabled.
        /// </summary>        
        public bool CanEditCustomStats
        {
            get { return _canEditCustomStats.Value; }
            private set { _canEditCustomStats.Value = value; }
        }

        /// <summary>
        /// CanEditCustomStats is a view-only value derived from ShowCustomStats; it is kept in sync
        /// by the constructor and by the ValueChanged handler on _showCustomStats.
        /// </summary>
        private void SetCanEditCustomStats()
        {
            CanEditCustomStats = ShowCustomStats;
        }

        /// <summary>
        /// Constructs objects needed for the FDS Stats panel.
        /// </summary>
        /// <param name="services"></param>
        public FdsStatsViewModel(IServiceProvider services, ChartProxy chartProxy) : base(services)
        {
            if (chartProxy == null)
            {
                throw new ArgumentNullException(nameof(chartProxy));
            }

            // Checked up front because every bound property and the custom stats collection below
            // read from this proxy.
            if (chartProxy.FdsStatsProxy == null)
            {
                throw new ArgumentException(@"fdsStatsProxy has not been initialized yet.");
            }

            //Parse Chart Properties
            _chartProxy = chartProxy;
            _fdsStatsProxy = chartProxy.FdsStatsProxy;

            //Bind Properties from Model
            _customStats =
                TransformCollection<SeriesFdsChartPropertyInfoProxy, SeriesFdsChartPropertyInfoViewModel>(
                    FdsStatsSeriesFdsChartPropertyInfo.CustomStatsPropertyName, _fdsStatsProxy,
                    spi =>
                    {
                        // Correlation entries get the subtype that also binds a correlation mode;
                        // every other entry gets the base series view model.
                        if (spi is CorrelSeriesPropertyInfoProxy)
                        {
                            return new CorrelationSeriesFdsChartPropertyInfoViewModel(services, _chartProxy, (CorrelSeriesPropertyInfoProxy)spi);
                        }

                        return new SeriesFdsChartPropertyInfoViewModel(services, _chartProxy, spi);
                    },
                    FdsStatsSeriesFdsChartPropertyInfo.CustomStatsPropertyName);
            _showCustomStats = BindProperty<bool>(FdsStatsSeriesFdsChartPropertyInfo.ShowCustomStatsPropertyName, _fdsStatsProxy);
            _statsDecimalPlaces = BindProperty<int>(FdsStatsSeriesFdsChartPropertyInfo.StatsDecimalPlacesPropertyName, _fdsStatsProxy);
            _statsDateFormat = BindProperty<string>(FdsStatsSeriesFdsChartPropertyInfo.StatsDateFormatPropertyName, _fdsStatsProxy);

            _canEditCustomStats = CreateProperty(nameof(CanEditCustomStats), false);
            // Sets the initial edit flag from the current value, since the handler registered
            // below fires only on later changes.
            SetCanEditCustomStats();

            // _showCustomStats has two handlers: this one updates the edit flag and the one
            // further down asks for a chart refresh, so both run on each change.
            _showCustomStats.ValueChanged += (e, a) =>
            {
                SetCanEditCustomStats();
            };

            // A change to the list, the show switch, the decimal places or the date format each
            // triggers UpdatePropertiesOnlyAsync, and none of these calls is awaited.
            _customStats.ValueChanged += (sender, args) =>
            {
                _chartProxy.UpdatePropertiesOnlyAsync();
            };
            _showCustomStats.ValueChanged += (sender, args) =>
            {
                _chartProxy.UpdatePropertiesOnlyAsync();
            };
            _statsDecimalPlaces.ValueChanged += (sender, args) => { _chartProxy.UpdatePropertiesOnlyAsync(); };
            _statsDateFormat.ValueChanged += (sender, args) => { _chartProxy.UpdatePropertiesOnlyAsync(); };
        }
    }
}

/*
 * Extends the series property-info proxy for a stats series. The custom-stats entries are exposed
 * as a collection of per-entry property-info proxies. The show-custom-stats flag, the decimal
 * places and the date format are exposed as bound values. Each setter queues its change on the
 * model thread through the base's chart-dirtying path, and the flag and decimal-place setters
 * first write a usage-log entry.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.Property;
    using System.Threading.Tasks;
    using BelreVo.Platform.Application.ICS.General.Utilities;
    using BelreVo.Platform.Application.ICS.Model.Logging;

    public class FDSStatsSeriesPropertyInfoProxy : SeriesFdsChartPropertyInfoProxy
    {
        private readonly TransformedCollectionProperty<SeriesFdsChartPropertyInfo, SeriesFdsChartPropertyInfoProxy> _seriesPropertyInfoProxies;
        private readonly BoundProperty<bool> _showCustomStats;
        private readonly BoundProperty<int> _statsDecimalPlaces;
        private readonly BoundProperty<string> _statsDateFormat;

        /// <summary>
        /// This is recomputed by an as-cast on every access, so it yields null if the base field
        /// holds another info type.
        /// </summary>
        private FdsStatsSeriesFdsChartPropertyInfo _fdsStatsSeriesPropertyInfo => _seriesPropertyInfo as FdsStatsSeriesFdsChartPropertyInfo;

        public NotifyingReadOnlyObservableCollection<SeriesFdsChartPropertyInfoProxy> SeriesPropertyInfoProxies => _seriesPropertyInfoProxies.Value;

        public bool ShowCustomStats => _showCustomStats.Value;

        public Task SetShowCustomStatsAsync(bool showCustomStats)
        {
            // Logging happens on the caller's thread before the change is queued, so an entry is
            // written even if the model update later fails. The payload is passed as a lambda that
            // produces an anonymous object holding the new value.
            LogUsageUtilities.TryLogAsJsonValue(
                LoggingConstants.UsageLogging,
                "ShowCustomStats",
                () => new
                {
                    ShowCustomStats = showCustomStats
                });
            return ChartDirtyActionOnModelThread(() => _fdsStatsSeriesPropertyInfo.ShowCustomStats = showCustomStats);
        }

        public int StatsDecimalPlaces => _statsDecimalPlaces.Value;

        public Task SetStatsDecimalPlaceAsync(int decimalPlaces)
        {
            LogUsageUtilities.TryLogAsJsonValue(
                LoggingConstants.UsageLogging,
                "SetStatsDecimalPlace",
                () => new
                {
                    DecimalPlaces = decimalPlaces
                });
            return ChartDirtyActionOnModelThread(() => _fdsStatsSeriesPropertyInfo.StatsDecimalPlaces = decimalPlaces);
        }

        public string StatsDateFormat => _statsDateFormat.Value;

        public Task SetStatsDateFormatAsync(string dateFormat)
        {
            // Unlike the two setters above, this setter writes no usage-log entry.
            return ChartDirtyActionOnModelThread(() => _fdsStatsSeriesPropertyInfo.StatsDateFormat = dateFormat);
        }

        public FDSStatsSeriesPropertyInfoProxy(FdsStatsSeriesFdsChartPropertyInfo info, ICoordinator coordinator, IProxyFactory proxyFactory)
                    : base(info, coordinator, proxyFactory)
        {
            // Each entry of the info's custom-stats collection is mapped to a proxy by the
            // factory. The exposed collection therefore holds SeriesFdsChartPropertyInfoProxy
            // items rather than raw infos.
            _seriesPropertyInfoProxies = TransformCollection<SeriesFdsChartPropertyInfo, SeriesFdsChartPropertyInfoProxy>(
                FdsStatsSeriesFdsChartPropertyInfo.CustomStatsPropertyName,
                info,
                proxyFactory.GetSeriesPropertyInfoProxy,
                FdsStatsSeriesFdsChartPropertyInfo.CustomStatsPropertyName);
            // These bindings use the cast view of the base info, whereas the collection above uses
            // the constructor argument directly.
            _showCustomStats = BindProperty<bool>(FdsStatsSeriesFdsChartPropertyInfo.ShowCustomStatsPropertyName, _fdsStatsSeriesPropertyInfo);
            _statsDecimalPlaces = BindProperty<int>(FdsStatsSeriesFdsChartPropertyInfo.StatsDecimalPlacesPropertyName, _fdsStatsSeriesPropertyInfo);
            _statsDateFormat = BindProperty<string>(FdsStatsSeriesFdsChartPropertyInfo.StatsDateFormatPropertyName, _fdsStatsSeriesPropertyInfo);
        }
    }
}

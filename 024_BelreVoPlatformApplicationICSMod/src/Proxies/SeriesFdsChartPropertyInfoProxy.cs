/*
 * Presents one series statistic's name, stat name and enabled flag to the UI as bound properties
 * and lets callers turn the statistic on or off. A toggle first records usage, then passes the
 * assignment to ProxyHelper. ProxyHelper's follow-up marks the chart dirty through the
 * property-info object itself, so this proxy needs no reference to the chart.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Property;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public class SeriesFdsChartPropertyInfoProxy : ModelProxy
    {
        /// <summary>
        /// The field is protected so derived proxies can reach the model object.
        /// </summary>
        protected readonly SeriesFdsChartPropertyInfo _seriesPropertyInfo;
        private readonly BoundProperty<string> _statName;
        private readonly BoundProperty<string> _name;
        private readonly BoundProperty<bool> _isEnabled;

        public string StatName => _statName.Value;

        public string Name => _name.Value;

        public bool IsEnabled => _isEnabled.Value;

        /// <summary>
        /// Usage is logged before anything is scheduled, with StatName as read at call time. It is
        /// logged even when isEnable already matches IsEnabled.
        /// </summary>
        public Task SetStatsEnabledAsync(bool isEnable)
        {
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "StatEnabled", () => new
            {
                Name = StatName,
                IsEnabled = isEnable,
            });

            return ChartDirtyActionOnModelThread(() =>
            {
                _seriesPropertyInfo.IsStatEnabled = isEnable;
            });
        }

        public SeriesFdsChartPropertyInfoProxy(SeriesFdsChartPropertyInfo seriesPropertyInfo, ICoordinator coordinator,
            IProxyFactory proxyFactory)
            : base(seriesPropertyInfo, coordinator, proxyFactory)
                
        {
            _seriesPropertyInfo = seriesPropertyInfo;
            _isEnabled = BindProperty<bool>(SeriesFdsChartPropertyInfo.IsEnabledPropertyName, _seriesPropertyInfo);
            _statName = BindProperty<string>(SeriesFdsChartPropertyInfo.StatNamePropertyName, _seriesPropertyInfo);
            _name = BindProperty<string>(SeriesFdsChartPropertyInfo.NamePropertyName, _seriesPropertyInfo);
        }

        /// <summary>
        /// The method is protected so subclasses can schedule other changes with the same dirtying
        /// step, which goes through SetChartDirty on _seriesPropertyInfo.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(System.Action actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                                                                actionToExecute,
                                                                () => _seriesPropertyInfo.SetChartDirty());
        }
    }
}

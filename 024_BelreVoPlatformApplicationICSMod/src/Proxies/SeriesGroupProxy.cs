/*
 * Wraps a series group and mirrors its Id and its series list. Each model series is turned into a
 * SeriesProxy through the proxy factory. The group's technical parameter manager is also exposed
 * as a proxy, fetched once in the constructor. Adapter requests and technical parameter changes
 * run on the model side. Parameter changes then mark each series in the group dirty, not a single
 * chart.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public class SeriesGroupProxy : ModelProxy
    {
        #region Property names

        /// <summary>
        /// These are the proxy's own member names. The constructor maps them to the model's Id and
        /// Series through its extra name argument.
        /// </summary>
        public const string IdPropertyName = nameof(Id);
        public const string SeriesPropertyName = nameof(Series);

        #endregion

        #region Backing fields
        private readonly ICS_SeriesGroup _SeriesGroup;
        private readonly BoundProperty<string> _Id;
        private readonly TransformedCollectionProperty<ICS_Series, SeriesProxy> _Series;
        /// <summary>
        /// This proxy is looked up once in the constructor from the group's GroupTechnicalParameter
        /// at that moment.
        /// </summary>
        public readonly GroupTechnicalParameterManagerProxy GroupTechnicalParameterManager;
        #endregion

        /// <summary>
        /// Id of the underlying series group.
        /// </summary>
        public string Id => _Id.Value;
        public NotifyingReadOnlyObservableCollection<SeriesProxy> Series => _Series.Value;

        /// <summary>
        /// Gets the ICS_Adapter used to request data and metadata from FDS.
        /// This function can be used to create asynchronous calls to FDS. In particular function....
        /// ChartData.ChangePriceRange(...), GlobalDates.SetDateRange(...) etc
        /// </summary>
        /// <returns>ICS Adapter</returns>
        public Task<ICS_Adapter> RequestSeriesGroupAdapterAsync(string ticker)
        {
            // The adapter lookup for the ticker runs on the model, and the returned task completes
            // with the adapter.
            return Coordinator.ScheduleOnModel(() => _SeriesGroup.GetAdapter(ticker));
        }

        public SeriesGroupProxy(ICS_SeriesGroup seriesGroup, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(seriesGroup, coordinator, proxyFactory)
        {
            _SeriesGroup = seriesGroup;
            _Id = BindProperty<string>(IdPropertyName, _SeriesGroup, nameof(_SeriesGroup.Id));
            _Series = TransformCollection<ICS_Series, SeriesProxy>(SeriesPropertyName, _SeriesGroup, s => ProxyFactory.GetSeriesProxy(s), nameof(_SeriesGroup.Series));
            GroupTechnicalParameterManager = ProxyFactory.GetGroupTechnicalParameterManagerProxy(_SeriesGroup.GroupTechnicalParameter);
        }

        public Task SetTechnicalParametersAsync(IDictionary<string, string> techParams)
        {
            Contract.Requires(techParams != null);

            return ChartDirtyActionOnModelThread(() => {
                _SeriesGroup.GroupTechnicalParameter.SetTechnicalParameter(techParams);
            });
        }

        /// <summary>
        /// The dirty step loops over _SeriesGroup.Series as it is when the step runs. If the group
        /// has no series, nothing is marked dirty.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(Action actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator,
                                                                actionToExecute,
                                                                () => _SeriesGroup.Series.ForEach(series => series.SetChartDirty()));
        }
    }
}

/*
 * Streams real-time updates for a chart compared with another ticker, using two intraday requests
 * run as one group: the comparison ticker's and the primary ticker's. Comparison results pass
 * through RelativeTransformation.SetRelativeValue and are raised as UpdateExistingPoints. Primary
 * results go through the base callback and are raised as ReplaceLast. The group field is shared by
 * subscribing, cancelling, the status check and the post-execution continuation. Cancelling clears
 * it, which turns any later check or continuation into a no-op.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    /// <summary>
    /// Represents a RT data source relative to another chart.
    /// </summary>
    public class RelativeRealTimeDataSource : RealTimeDataSource
    {
        /// <summary>
        /// Null until a subscription builds the group, and null again after cancellation. The base
        /// class's own request field stays null here because the base subscribe method is
        /// overridden, so cancellation relies on this group alone.
        /// </summary>
        private IntradayGroup _intradayGroup;

        /// <summary>
        /// The ticker of the comparison chart to be used to get intraday data.
        /// </summary>
        private readonly string _relTicker;

        /// <summary>
        /// The target currency of the comparison chart to be used to get intraday data.
        /// </summary>
        private readonly string _relTargetCurrency;

        /// <summary>
        /// Gets a value indicating whether the instance has already been disposed.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="RelativeRealTimeDataSource"/> class.
        /// </summary>
        public RelativeRealTimeDataSource(IServiceProvider services,
                                          RealTimeDataItemDefinitions itemDefs,
                                          DataTypes types,
                                          string ticker,
                                          string targetCurrency,
                                          string relTicker,
                                          string relTargetCurrency)
            : base(services, itemDefs, types, ticker, targetCurrency)
        {
            Contract.Requires(relTicker != null);
            Contract.Requires(relTargetCurrency != null);

            _relTargetCurrency = relTargetCurrency;
            _relTicker = relTicker;
        }

        /// <summary>
        /// Cancels the Intraday RT request.
        /// </summary>
        public override void CancelRTRequest()
        {
            // With no group there is nothing to cancel, so repeated cancels and Dispose after a
            // cancel are harmless.
            if (_intradayGroup == null)
                return;

            // Each entry's key is a request and its value carries that request's real-time status.
            // Both requests are cancelled.
            foreach (var kvp in _intradayGroup.Requests)
            {
                kvp.Key.CancelRequest();
            }
            
            _intradayGroup = null;
        }

        /// <summary>
        /// Returns <c>true</c> if the underlying data-source is currently subscribed otherwise <c>false</c>.
        /// </summary>
        internal bool IsDataSourceSubscribed()
        {
            // With no active group, nothing counts as subscribed.
            if (_intradayGroup == null) return false;

            var isSubscribed = true;
            // Every request must report IsSubscribed. The first one that doesn't makes the result
            // false.
            foreach (var kvp in _intradayGroup.Requests)
            {
                if (!kvp.Value.RealTimeRequestStatus.IsSubscribed)
                {
                    isSubscribed = false;
                    break;
                }
            }

            return isSubscribed;
        }

        /// <summary>
        /// Subscribes to the realtime updates.
        /// </summary>
        public override void SubscribeRealTimeUpdate(Type xdataType, Type ydataType, IList<IIntradayTransformation> trans)
        {
            Contract.Requires(xdataType != null);
            Contract.Requires(ydataType != null);
            Contract.Requires(trans != null);

            // Returns without building a group. The primary ticker's own validity is checked
            // later, inside GeneratePrimaryRealTimeRequest.
            if (!_itemDefs.IsValid || String.IsNullOrEmpty(_relTicker))
            {
                return;
            }

            // Only int, long, float or double y types with a non-empty transformation list
            // subscribe. A string y type, for example, silently subscribes nothing.
            if ((ydataType == typeof(double) || ydataType == typeof(float) ||
                ydataType == typeof(long) || ydataType == typeof(int)) && trans.Any())
            {
                // The list must hold a RelativeTransformation, since First throws
                // InvalidOperationException otherwise. If it holds several, the first is used.
                var relTrans = trans.Where(t => t is RelativeTransformation)
                             .Select(t => t as RelativeTransformation)
                             .First();

                // Built before the relative request with the full list, so its callback runs every
                // transformation. A null result, such as from an empty primary ticker, leaves no
                // group and executes nothing.
                var primaryRequest = GeneratePrimaryRealTimeRequest(xdataType, ydataType, trans);
                if (primaryRequest == null) return;

                // Assigned before execution so that a cancel arriving while the task runs can
                // still reach both requests.
                _intradayGroup = new IntradayGroup(new[] { GenerateRelativeRealTimeRequest(relTrans), primaryRequest });

                var task = _dataFetcher.ExecuteAsync(new DataRequestGroup(new FqlGroup(),_intradayGroup));

                // Runs on the model only if the task ran to completion, so a faulted or cancelled
                // task skips the check. One unsubscribed request cancels both.
                Services.GetServiceOrThrow<ICoordinator>().ContinueOnModel(task, () =>
                {
                    // A null group here means a cancel or Dispose happened while the task was
                    // running.
                    if (_intradayGroup == null) return;

                    // If any of the intraday responses from the data-request-group are not subscribed, cancel the rt-request
                    if (_intradayGroup.Requests.Any(x => !x.Value.RealTimeRequestStatus.IsSubscribed))
                    {
                        CancelRTRequest();
                    }
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            }
        }

        /// <summary>
        /// Mirrors the primary request's fields, 1-minute frequency and time range, but uses the
        /// comparison ticker and currency. Its FX-conversion flag comes from the comparison
        /// ticker's metadata.
        /// </summary>
        private IntradayRequest GenerateRelativeRealTimeRequest(RelativeTransformation relativeTransformation)
        {
            Contract.Requires(relativeTransformation != null);
            
            return new IntradayRequest(_relTicker,
                                        _relTargetCurrency,
                                        RealTimeDataItemDefinitions.GetIntradayFieldInfo(_itemDefs),
                                        IntradayDateTime.Now,
                                        IntradayDateTime.Now,
                                        new IntradayFrequency(IntradayFrequencyUnit.Minute,
                                                              1),
                                        false,
                                        result =>
                                        {
                                            // An empty result raises nothing. Unlike the primary
                                            // callback, no value type conversion is applied.
                                            if (!result.Any())
                                                return;

                                            IEnumerable<ResultData> ydata = result.GetResultsOf(_itemDefs.X.RealTimeField);
                                            IEnumerable<ResultData> xdata = result.GetResultsOf(_itemDefs.Y.RealTimeField);

                                            // The relative transformation rewrites points for the
                                            // comparison series. Raising UpdateExistingPoints
                                            // tells listeners to adjust points already shown
                                            // rather than replace the last one.
                                            var data = relativeTransformation.SetRelativeValue(DataVectorHelper.GetDataPointList(ydata, xdata, true));

                                            if (data.Any())
                                            {
                                                this.RaiseDataSourceUpdated(this, new RealTimeDataSourceUpdatedEventArgs(
                                                                                    data,
                                                                                    DataSourceUpdatedType.UpdateExistingPoints));
                                            }
                                        },
                                        SupportsRtFxConversion(_relTicker));
        }

        /// <summary>
        /// Keeps its own flag because the base flag is private. The base Dispose then calls the
        /// virtual CancelRTRequest again, which lands here, finds the group null and returns.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    CancelRTRequest();
                }
                _disposed = true;
            }
            base.Dispose(disposing);
        }
    }
}

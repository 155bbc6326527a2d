using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    /// <summary>
    /// Represents a RT data source.
    /// </summary>
    public class RealTimeDataSource : IDisposable
    {
        /// <summary>
        /// The data fetcher used to return price time series data.
        /// </summary>
        protected readonly DataFetcher _dataFetcher;

        /// <summary>
        /// The IRequest used to return price time series data.
        /// </summary>
        private IntradayRequest _request;

        /// <summary>
        /// The itemDefs
        /// </summary>
        protected readonly RealTimeDataItemDefinitions _itemDefs;

        /// <summary>
        /// Types supplied by the caller and kept for the life of the source; the shown methods
        /// never read them.
        /// </summary>
        protected readonly DataTypes _dataTypes;

        /// <summary>
        /// The ticker to be used to get intraday data
        /// </summary>
        protected readonly string _ticker;
        
        /// <summary>
        /// Currency passed to every intraday request; the constructor requires it to be non-null,
        /// but it may be empty.
        /// </summary>
        protected readonly string _targetCurrency;

        /// <summary>
        /// Gets the Services in use by this instance
        /// </summary>
        protected IServiceProvider Services
        {
            // Exposed so that subclasses can resolve services such as the coordinator or the
            // metadata cache when they need them.
            get { return _services; }
        }

        /// <summary>
        /// The services in use by this instance
        /// </summary>
        private readonly IServiceProvider _services;

        /// <summary>
        /// Gets a value indicating whether the instance has already been disposed.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="RealTimeDataSource"/> class.
        /// </summary>
        public RealTimeDataSource(IServiceProvider services, RealTimeDataItemDefinitions itemDefs, DataTypes types,
                                  string ticker, string targetCurrency)
        {
            // Every argument must be non-null; later code dereferences these fields without
            // further checks.
            Contract.Requires(services != null);
            Contract.Requires(itemDefs != null);
            Contract.Requires(types != null);
            Contract.Requires(ticker != null);
            Contract.Requires(targetCurrency != null);

            _services = services;
            _itemDefs = itemDefs;
            _request = null;
            // Resolved once here, so a missing DataFetcher fails construction instead of failing
            // the first subscription.
            _dataFetcher = services.GetServiceOrThrow<DataFetcher>();
            _dataTypes = types;
            _ticker = ticker;
            _targetCurrency = targetCurrency;
        }

        /// <summary>
        /// Cancels the Intraday RT request.
        /// </summary>
        public virtual void CancelRTRequest()
        {
            // Cancelling clears the field, so a second call, or a call before any subscription,
            // does nothing.
            if (_request != null)
            {
                _request.CancelRequest();
                _request = null;
            }
        }
        
        /// <summary>
        /// Subscribes to the realtime updates.
        /// </summary>
        public virtual void SubscribeRealTimeUpdate(Type xdataType, Type ydataType, IList<IIntradayTransformation> trans)
        {
            Contract.Requires(xdataType != null);
            Contract.Requires(ydataType != null);
            Contract.Requires(trans != null);

            // The previous request is overwritten without being cancelled, so callers should call
            // CancelRTRequest before subscribing again.
            _request = GeneratePrimaryRealTimeRequest(xdataType, ydataType, trans);
            // Null means the item definitions are invalid or the ticker is empty; nothing is
            // fetched in that case.
            if (_request == null) return;

            // The request goes out alone in an intraday group with an empty FQL group. Updates
            // arrive later through the callback, not through the returned task.
            _dataFetcher.ExecuteAsync(new DataRequestGroup(new FqlGroup(), new IntradayGroup(new[] { _request })));
        }

        /// <summary>
        /// Builds a one-minute intraday request that starts and ends at the current time. Each
        /// result is converted, run through the transformations in order, and raised as a
        /// ReplaceLast update.
        /// </summary>
        protected IntradayRequest GeneratePrimaryRealTimeRequest(Type xdataType, Type ydataType, IList<IIntradayTransformation> trans)
        {
            // An empty ticker cannot be requested; this returns null instead of throwing.
            if (!_itemDefs.IsValid || String.IsNullOrEmpty(_ticker))
            {
                return null;
            }

            return new IntradayRequest(_ticker,
                                       _targetCurrency,
                                       RealTimeDataItemDefinitions.GetIntradayFieldInfo(_itemDefs),
                                       IntradayDateTime.Now,
                                       IntradayDateTime.Now,
                                       new IntradayFrequency(IntradayFrequencyUnit.Minute, 1),
                                       false,
                                       result =>
                                       {
                                           // Errored or empty results are dropped silently, so
                                           // listeners see no event for them.
                                           if (result.Error || !result.Any())
                                               return;

                                           IEnumerable<ResultData> ydata = result.GetResultsOf(_itemDefs.X.RealTimeField);
                                           IEnumerable<ResultData> xdata = result.GetResultsOf(_itemDefs.Y.RealTimeField);

                                           ydata = ChangeTheTypesOfEachObjectInList(ydata, xdataType);
                                           xdata = ChangeTheTypesOfEachObjectInList(xdata, ydataType);

                                           // Pairs the two result sequences into data points.
                                           IEnumerable<DataPoint> data = DataVectorHelper.GetDataPointList(ydata, xdata, true);

                                           // Each transformation receives the output of the one
                                           // before it, wrapped under the "Value" key. The order
                                           // of trans is therefore significant; an empty list
                                           // passes the data through unchanged.
                                           foreach (IIntradayTransformation t in trans)
                                           {
                                               data = t.TransformRT(new Dictionary<string, DataPoint[]>
                                                               {
                                                                   {"Value", data.ToArray()}
                                                               });
                                           }

                                           // Listeners are only notified when at least one point
                                           // remains after all transformations.
                                           if (data.Any())
                                           {
                                               // ReplaceLast tells listeners to replace the latest
                                               // point with this data instead of appending it.
                                               this.RaiseDataSourceUpdated(this, new RealTimeDataSourceUpdatedEventArgs(
                                                                                     data,
                                                                                     DataSourceUpdatedType.ReplaceLast));
                                           }
                                       },
                                       SupportsRtFxConversion(_ticker));
        }

        /// <summary>
        /// Changes the types of each object in list.
        /// </summary>
        private IEnumerable<ResultData> ChangeTheTypesOfEachObjectInList(IEnumerable<ResultData> list, Type type)
        {
            Contract.Requires(list != null);
            Contract.Requires(type != null);

            // Lazy projection; values are converted only when the sequence is enumerated.
            return list.Select(x => x.With(NaConvert.ChangeType(x.Value, type)));
        }

        /// <summary>
        /// This event is raised whenever a <see cref="DataPoint"/> has been added to the data source.
        /// </summary>
        public event EventHandler<RealTimeDataSourceUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Raises the <see cref="DataSourceUpdated"/> event.
        /// </summary>
        protected void RaiseDataSourceUpdated(object sender, RealTimeDataSourceUpdatedEventArgs args)
        {
            // Copying the delegate to a local first means a handler removed on another thread
            // between the check and the call cannot cause a null invocation.
            EventHandler<RealTimeDataSourceUpdatedEventArgs> handler = this.DataSourceUpdated;
            if (handler != null)
            {
                handler(sender, args);
            }
        }

        /// <summary>
        /// Returns whether or not the specified <paramref name="ticker"/> supports RT FX conversion.
        /// </summary>
        protected bool SupportsRtFxConversion(string ticker)
        {
            // The cache is resolved on every call; GetServiceOrThrow throws if it is not
            // registered.
            return SupportsRtFxConversion(this.Services.GetServiceOrThrow<TickerMetadataCache>(), ticker);
        }

        /// <summary>
        /// Returns whether or not the ticker supports RT FX conversion based on its metadata.
        /// </summary>
        public static bool SupportsRtFxConversion(TickerMetadataCache tickerMetadataCache, string ticker)
        {
            Contract.Requires(tickerMetadataCache != null);
            Contract.Requires(ticker != null);

            // The metadata for the ticker is read from the cache.
            FxConversionType metadata = tickerMetadataCache.GetMetadata(ticker).SupportsRtFxConversion;

            // OnlyLocalCode counts as supported, just like Yes; every other value means no RT FX
            // conversion.
            return metadata == FxConversionType.SupportsConversion || metadata == FxConversionType.DoesNotSupportRtFxConversionForEndOfDayMode;
        }

        ///<summary>
        ///  Performs application-defined tasks associated with freeing, releasing, or resetting
        ///  unmanaged resources.
        ///</summary>
        ///<remarks>
        /// See <see href="http://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx">
        /// http://msdn.microsoft.com/en-us/library/b1yfkh5e.aspx
        /// </see>
        /// for implementation details
        /// </remarks>
        public void Dispose()
        {
            // GC.SuppressFinalize is called after Dispose(true) succeeds, following the standard
            // dispose pattern.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing">
        /// <c>true</c> to release both managed and unmanaged resources;
        /// <c>false</c> to release only unmanaged resources.</param>
        /// <remarks>
        /// See <see href="http://msdn.microsoft.com/en-us/library/ee712771.aspx">
        /// http://msdn.microsoft.com/en-us/library/ee712771.aspx
        /// </see>
        /// for implementation details
        /// </remarks>
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes repeated Dispose calls harmless.
            if (!_disposed)
            {
                if (disposing)
                {
                    // Managed cleanup runs only when called from Dispose, never from a finalizer
                    // path. CancelRTRequest is virtual, so a subclass's override runs here.
                    CancelRTRequest();
                }
                _disposed = true;
            }
        }

        /// <summary>
        /// This should return anything that could want to be requested.
        /// </summary>
        public virtual IEnumerable<IRequestable> Requestables
        {
            // This base source exposes nothing to request; subclasses may override it.
            get { return Enumerable.Empty<IRequestable>(); }
        }
    }
}

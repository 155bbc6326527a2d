/*
 * Combines up to three data sources for one data item definition and ticker: an FQL source, a
 * realtime source and an intraday source. Each source is rebuilt whenever the ticker, the intraday
 * transformations or the request parameters change, and their update events are passed on as one
 * DataSourceUpdated event. RequestUpdate rebuilds the sources, creates the intraday preparation
 * wrapper and sends the requests. ProcessUpdate then handles the responses in order: first the FQL
 * source, then the wrapper, then the realtime subscription (which uses the types of the last FQL
 * point), then the intraday source. The FQL definition with series transformations applied is
 * resolved lazily and cached behind a dirty flag. Small event-argument classes carry the data
 * passed between the sources and the manager.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.FormulaMetadata;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    /// <summary>
    ///     manager class helping to synchronize the FQL, realtime and (soon) historical DataManagers
    /// </summary>
    [SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling", Justification = "This is a manager, so it must have high coupling")]
    public class DataSourceManager : IDataSourceManager, IDisposable
    {
        /// <summary>
        /// Ticker metadata, used to resolve local currencies and to check FX-conversion support. It
        /// is also handed to every IntradayDataSource.
        /// </summary>
        private readonly TickerMetadataCache _tickerCache;      
        /// <summary>
        /// Accepted-frequency rules handed to IntradayDataSource; comes from the constructor
        /// override when one is given, otherwise from the service provider.
        /// </summary>
        private readonly IFrequencyService _frequencyLimits;
        /// <summary>
        /// Passed to IntradayDataSource.RequestUpdate to resolve request dates.
        /// </summary>
        private readonly IDateResolutionService _dateResolutionService;
        /// <summary>
        /// Used to resolve services lazily: the formula cache, the host time zone, and dependencies
        /// of realtime sources.
        /// </summary>
        private readonly IServiceProvider _services;

        /// <summary>
        /// Holds the FQL, realtime and intraday items plus the Types that every created data source
        /// receives.
        /// </summary>
        private readonly DataItemDefinition _absoluteDataItemDefinition;
        
        /// <summary>
        /// Used in three places: as the fallback definition when no transformed one exists, as the
        /// X code handed to the intraday wrapper, and as input to yield-curve realtime sources.
        /// </summary>
        public readonly FqlDataItemDefinitions OriginalFqlDefinitions;
        /// <summary>
        /// Cached result of TransformedDataItemDefinition; only current while
        /// _needToResoveTransformations is false.
        /// </summary>
        private FqlDataItemDefinitions _transformedDataItemDefinition;

        /// <summary>
        ///     <see cref="IDataSourceManager.AbsoluteDataItemDefinition" />
        /// </summary>
        public IDataItemDefinition AbsoluteDataItemDefinition
        {
            get
            {
                Contract.Ensures(Contract.Result<IDataItemDefinition>() != null);
                return (_absoluteDataItemDefinition);
            }
        }

        /// <summary>
        /// Lazily rebuilds the FQL definition so that the current series transformations are
        /// applied to its Y series.
        /// </summary>
        private FqlDataItemDefinitions TransformedDataItemDefinition
        {
            get
            {
                // The flag is set by the constructor, by the SeriesTransformationsList setter and
                // by this property's setter, so the first read always resolves.
                if (_needToResoveTransformations)
                {
                    // Looks up a FormulaDescriptor (built from the transformation list and Y's FQL
                    // code) in the formula metadata cache. The returned FormulaWithTransformations
                    // becomes the new Y, keeping Y's original cache time; null is passed as With's
                    // first argument.
                    _transformedDataItemDefinition = (_absoluteDataItemDefinition.FqlDataItem).With(null,
                        new FqlDataItemDefinition(_services.GetServiceOrThrow<GroupFetcherCacheManager<FormulaDescriptor, FormulaMetadata.FormulaMetadata>>().GetData(new FormulaDescriptor(SeriesTransformationsList, _absoluteDataItemDefinition.FqlDataItem.Y.FqlCode), false).FormulaWithTransformations, _absoluteDataItemDefinition.FqlDataItem.Y.CacheTime));
                    // Later reads reuse the cached definition until the transformations change
                    // again.
                    _needToResoveTransformations = false;
                }
                return (_transformedDataItemDefinition);
            }
            // A stored value is kept only until the next read, because the flag set here makes
            // that read rebuild the definition from SeriesTransformationsList.
            set
            {
                _transformedDataItemDefinition = value;
                _needToResoveTransformations = true;
            }
        }

        /// <summary>
        /// <see cref="SeriesTransformationsList"/>
        /// </summary>
        private IReadOnlySeriesTransformationsList SeriesTransformationsList
        {
            get
            {
                return _seriesTransformationsList;
            }
            // Changing the list only marks the definition as stale; existing data sources keep the
            // old definition until they are recreated.
            set
            {
                _needToResoveTransformations = true;
                _seriesTransformationsList = value;
            }
        }

        /// <summary>
        ///     this methods puts SeriesTransformations in the DataSourceManager
        /// </summary>
        /// <remarks>
        ///     for the moment one may assume, that only Basis Transformations will be applied
        /// </remarks>
        /// <remarks>
        ///     made public for testPurposes
        /// </remarks>
        public void SetSeriesTransformations(IReadOnlySeriesTransformationsList seriesTransformations)
        {
            // Takes effect only when the next FQL data source is built, that is, on SetTicker,
            // ApplyIntradayTransformation or RequestUpdate.
            SeriesTransformationsList = seriesTransformations;
        }

        /// <summary>
        ///     Constructor
        /// </summary>
        /// <param name="absoluteDefinition">the absolute data item definition</param>
        /// <param name="originalFql">the fql definition in the same format as it was handed over from the data manager to the application services</param>
        /// <param name="freqLimitsOverride">a frequency service to determine the accepted data frequency values</param>
        public DataSourceManager(IServiceProvider services, DataItemDefinition absoluteDefinition, FqlDataItemDefinitions originalFql, IFrequencyService freqLimitsOverride = null)
        {
            // Every dependency except freqLimitsOverride must be non-null; the frequency service
            // falls back to the provider.
            Contract.Requires(absoluteDefinition != null);
            Contract.Requires(originalFql != null);
            Contract.Requires(services != null);
            // Starts with an empty transformation list, so a definition can be resolved even if
            // SetSeriesTransformations is never called.
            SeriesTransformationsList = new SeriesTransformationsList();
            _needToResoveTransformations = true;
            _services = services;
            _absoluteDataItemDefinition = absoluteDefinition;
            OriginalFqlDefinitions = originalFql;
            _tickerCache = services.GetServiceOrThrow<TickerMetadataCache>(); //needed to request available currencies
            // The existing comment's empty list also satisfies the non-null Ensures on
            // IntradayTransformations and the OfType queries in the Create methods.
            _intradayTransformations = new List<IIntradayTransformation>(); //need to have an empty initial list, so that it is safe to request intraday transformations
            _dateResolutionService = services.GetServiceOrThrow<IDateResolutionService>(); //needed for intraday data
            // An explicit override wins; otherwise the provider must supply IFrequencyService or
            // the lookup throws.
            _frequencyLimits = freqLimitsOverride ?? _services.GetServiceOrThrow<IFrequencyService>();
            // No data source exists until SetTicker or RequestUpdate. Because the ticker starts as
            // the empty string, SetTicker("") on a new instance does nothing.
            Ticker = string.Empty;
        }

        /// <summary>
        ///     the FQL DataManager (can be null)
        /// </summary>
        private FqlDataSource FqlDataSource
        {
            // Holds the current FQL source, which is null when the parameters are not historical
            // or the FQL item is invalid.
            get
            {
                return _fqlDataSourcePrivate;
            }
            set
            {
                // Re-assigning the same source is skipped, which avoids double handler
                // subscriptions and a repeated TransformationApplied event.
                if (_fqlDataSourcePrivate == value) return;
                if (_fqlDataSourcePrivate != null)
                {
                    // Detaching the old source's handlers stops its late updates from reaching
                    // this manager's listeners; no cancel call is made on FQL sources.
                    _fqlDataSourcePrivate.DataSourceUpdated -= OnFqlDataSourceUpdated;
                    _fqlDataSourcePrivate.SubstitutedFqlItemUpdated -= OnSubstitutedFqlItemUpdated;
                    _fqlDataSourcePrivate = null;
                }
                _fqlDataSourcePrivate = value;
                if (_fqlDataSourcePrivate != null)
                {
                    _fqlDataSourcePrivate.DataSourceUpdated += OnFqlDataSourceUpdated;
                    _fqlDataSourcePrivate.SubstitutedFqlItemUpdated += OnSubstitutedFqlItemUpdated;
                    // Each newly attached source immediately announces its FqlItem, so listeners
                    // learn which FQL (possibly transformed) will be requested.
                    RaiseTransformationAppliedFqlItemUpdated(this, new TransformationAppliedFqlUpdatedEventArgs(_fqlDataSourcePrivate.FqlItem));
                }
          }
        }

        private RealTimeDataSource RealTimeDataSource
        {
            get
            {
                return _rtDataSourcePrivate;
            }
            set
            {
                if (_rtDataSourcePrivate == value) return;
                if (_rtDataSourcePrivate != null)
                {
                    // The old source's realtime request is cancelled before its handler is
                    // removed, so replacing or clearing the source also ends its subscription.
                    _rtDataSourcePrivate.CancelRTRequest();
                    _rtDataSourcePrivate.DataSourceUpdated -= OnRealTimeDataSourceUpdated;
                }
                _rtDataSourcePrivate = value;
                if (_rtDataSourcePrivate != null)
                {           
                    _rtDataSourcePrivate.DataSourceUpdated += OnRealTimeDataSourceUpdated;
                }
            }
        }

        private IntradayDataSource IntradayDataSource
        {
            get
            {
                return _intradayDataSourcePrivate;
            }
            set
            {
                if (_intradayDataSourcePrivate == value) return;
                if (_intradayDataSourcePrivate != null)
                {
                    // The old source is detached the same way as the realtime one. Its
                    // realtime-style updates share OnRealTimeDataSourceUpdated with
                    // RealTimeDataSource.
                    _intradayDataSourcePrivate.CancelRTRequest();
                    _intradayDataSourcePrivate.TimeSalesDataSourceUpdated -= OnTimeSalesDataSourceUpdated;
                    _intradayDataSourcePrivate.RealTimeDataSourceUpdated -= OnRealTimeDataSourceUpdated;
                }
                _intradayDataSourcePrivate = value;
                if (_intradayDataSourcePrivate != null)
                {
                    _intradayDataSourcePrivate.TimeSalesDataSourceUpdated += OnTimeSalesDataSourceUpdated;
                    _intradayDataSourcePrivate.RealTimeDataSourceUpdated += OnRealTimeDataSourceUpdated;
                }
            }
        }

        /// <summary>
        /// <see cref="IDataSourceManager.Ticker"/>
        /// </summary>
        public string Ticker { get; private set; }

        /// <summary>
        /// <see cref="IDataSourceManager.SetTicker"/>
        /// </summary>
        public void SetTicker(string ticker)
        {
            Contract.Requires(ticker != null);
            Contract.Requires(ticker != null);
            
            // Uses ordinal string equality; passing the same ticker again keeps the existing
            // sources and their subscriptions.
            if (Ticker != ticker) //only do something if we are dealing with a new ticker. thinkCell should be able to give us the same ticker twice, without us freaking out
            {
                Ticker = ticker;
                // With null parameters only an FQL source can be created, because the realtime and
                // intraday builders need non-null parameters. Until the next RequestUpdate, only
                // FQL data is available.
                InvalidateOldAndCreateNewDataSources(null);
            }
        }

        /// <summary>
        ///     <see cref="IDataSourceManager.IntradayTransformations" />
        /// </summary>
        public IEnumerable<IIntradayTransformation> IntradayTransformations
        {
            get
            {
                Contract.Ensures(Contract.Result<IEnumerable<IIntradayTransformation>>() != null);
                return (_intradayTransformations);
            }
        }

        /// <summary>
        ///     <see cref="IDataSourceManager.ApplyIntradayTransformation" />
        /// </summary>
        public void ApplyIntradayTransformation(IEnumerable<IIntradayTransformation> trans)
        {
            Contract.Requires(trans != null);
            Contract.Requires(trans != null);
            // The sequence reference is stored as given and enumerated again by every later
            // consumer.
            _intradayTransformations = trans;
            // Like SetTicker, this rebuilds with null parameters, so realtime and intraday sources
            // are dropped until the next RequestUpdate.
            InvalidateOldAndCreateNewDataSources(null);
        }

        /// <summary>
        /// <see cref="IDataSourceManager.RequestUpdate"/>
        /// </summary>
        public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter pars)
        {
            Contract.Requires(fqlRequests != null);
            Contract.Requires(pars != null);
            Contract.Requires(fqlRequests != null);
            Contract.Requires(pars != null);
            // Every request starts from freshly built sources; the property setters cancel any old
            // realtime subscriptions first.
            InvalidateOldAndCreateNewDataSources(pars);

            // The wrapper receives the realtime source's requestables, or an empty sequence when
            // there is no realtime source for these parameters.
            var rtables = RealTimeDataSource == null ? Enumerable.Empty<IRequestable>() : RealTimeDataSource.Requestables;
            // A new wrapper is built on every request; ProcessUpdate depends on this, so
            // RequestUpdate must run before ProcessUpdate.
            _intradayPreparationWrapper = IntradayPreparationWrapperFactory.Create(_absoluteDataItemDefinition, Ticker, IntradayTransformations, rtables);
            
            if (FqlDataSource != null)
            {
                // If the FQL source declines to request, the method returns early: neither the
                // wrapper nor the intraday source gets a request.
                if (!FqlDataSource.RequestUpdate(fqlRequests.FqlGroup, pars))
                {
                    return;
                }
                // Gives the wrapper both the original X code and the X code the FQL source
                // actually uses, which may differ after transformation.
                _intradayPreparationWrapper.RequestUpdate(fqlRequests, pars, OriginalFqlDefinitions.X.FqlCode, FqlDataSource.FqlItem.X.FqlCode);
            }

            if (IntradayDataSource != null)
            {
                IntradayDataSource.RequestUpdate(fqlRequests.IntradayGroup, pars, _dateResolutionService);
            }
        }

        /// <summary>
        /// <see cref="IDataSourceManager.ProcessUpdate"/>
        /// </summary>
        public void ProcessUpdate(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null);
            Contract.Requires(fqlRequests != null);
            // Stays null unless the wrapper fills it while processing.
            List<IIntradayTransformation> waitList = null;

            // Returns early only when FQL processing reports complete, a wrapper exists, and the
            // wrapper says it is not ready. If FQL processing reports false, the wrapper is not
            // consulted and execution continues with last possibly null.
            if (ProcessFqlDataSource(fqlRequests.FqlGroup, out var last) && _intradayPreparationWrapper != null && !_intradayPreparationWrapper.ProcessUpdate(fqlRequests, last, out waitList))
            {
                return;
            }

            if (RealTimeDataSource != null)
            {
                if (waitList == null)
                {
                    // With no wait list from the wrapper, the subscription receives an empty list.
                    waitList = Enumerable.Empty<IIntradayTransformation>().ToList();
                }

                // Without an FQL point there are no value types to subscribe with. This return
                // also skips intraday processing.
                if (last == null)
                {
                    return;
                }

                // The subscription is typed by the runtime types of the last point's X and Y
                // values. When ProcessFqlDataSource substituted a point, these are the types of
                // the NA values.
                RealTimeDataSource.SubscribeRealTimeUpdate(last.X.Value.GetType(),
                    last.Y.Value.GetType(), waitList);
            }


            if (IntradayDataSource != null)
            {
                // Reached only if neither early return above was taken.
                IntradayDataSource.ProcessUpdate(fqlRequests.IntradayGroup);
            }
            
        }

        /// <summary>
        /// Processes an FQL update
        /// </summary>
        /// <param name="fqlGroup">the fql response group</param>
        /// <param name="last">the first data point of the FQL, which is not NA</param>
        /// <returns>true if we do not need to wait for other updates</returns>
        private bool ProcessFqlDataSource(FqlGroup fqlGroup, out DataPoint last)
        {
            // No FQL source means nothing to process: returns false with last set to null.
            if (FqlDataSource == null)
            {
                last = null;
                return false;
            }

            // The callee decides completeness and supplies last, the first non-NA point.
            if (FqlDataSource.ProcessUpdate(fqlGroup, out last))
            {
                return true; //we got a complete update, no need to wait for something
            }

            // When FQL is incomplete but the wrapper does not depend on it, processing continues
            // with an NA/NA point so that the realtime subscription can still be made.
            if ((_intradayPreparationWrapper != null) && (!_intradayPreparationWrapper.CaresAboutFql()))
            {
                last = new DataPoint(ResultData.Create(NA.Val), ResultData.Create(NA.Val));
                return true;
            }

            // Incomplete FQL that the wrapper still needs, or no wrapper at all: the caller must
            // not subscribe yet.
            return false;
        }

        /// <summary>
        /// <see cref="IDataSourceManager.ProcessStandaloneUpdate"/>
        /// </summary>
        public void ProcessStandaloneUpdate(DataRequestGroup fqlRequests)
        {
            // Handles responses without the wrapper and without a realtime subscription; the last
            // FQL point is discarded.
            Contract.Requires(fqlRequests != null);
            Contract.Requires(fqlRequests != null);
            
            if (FqlDataSource != null) 
            {
                FqlDataSource.ProcessUpdate(fqlRequests.FqlGroup, out _);
            }
            

            if (IntradayDataSource != null)
            {
                IntradayDataSource.ProcessUpdate(fqlRequests.IntradayGroup);
            }
        }

        /// <summary>
        /// <see cref="IDataSourceManager.CancelAllRealTimeSubscriptions"/>
        /// </summary>
        public void CancelAllRealTimeSubscriptions()
        {
            // Only the requests are cancelled. The sources stay assigned and keep their event
            // handlers, so a later ProcessUpdate can subscribe again.
            if (RealTimeDataSource != null)
            {
                RealTimeDataSource.CancelRTRequest();
            }
            if (IntradayDataSource != null)
            {
                IntradayDataSource.CancelRTRequest();
            }
        }
        

        /// <summary>
        ///     <see cref="IDataSourceManager.DataSourceUpdated" />
        /// </summary>
        public event EventHandler<DataSourceUpdatedEventArgs> DataSourceUpdated;

        private void OnFqlDataSourceUpdated(object sender, FqlDataSourceUpdatedEventArgs args)
        {
            // FQL updates always replace all data and carry new types. The sender is the FQL
            // source, not this manager.
            DataSourceUpdated?.Invoke(sender,
                new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, args.DataTypes, args.Data));
        }

        private void OnRealTimeDataSourceUpdated(object sender, RealTimeDataSourceUpdatedEventArgs args)
        {
            // Passes the source's update type through with null types. This handler serves both
            // the realtime source and the intraday source's realtime event.
            DataSourceUpdated?.Invoke(sender, new DataSourceUpdatedEventArgs(args.UpdatedType, null, args.Data));
        }

        private void OnTimeSalesDataSourceUpdated(object sender, TimeSalesDataSourceUpdatedEventArgs args)
        {
            // Time and sales updates replace all data, like FQL updates.
            DataSourceUpdated?.Invoke(sender, new DataSourceUpdatedEventArgs(DataSourceUpdatedType.ReplaceAll, args.DataTypes, args.Data));
        }

        /// <summary>
        /// <see cref="IDataSourceManager.TransformationAppliedFqlItemUpdated"/>
        /// </summary>
        public event EventHandler<TransformationAppliedFqlUpdatedEventArgs> TransformationAppliedFqlItemUpdated;

        private void RaiseTransformationAppliedFqlItemUpdated(object sender, TransformationAppliedFqlUpdatedEventArgs args)
        {
            // Raised only from the FqlDataSource setter, with this manager as sender.
            TransformationAppliedFqlItemUpdated?.Invoke(sender, args);
        }

        /// <summary>
        ///     <see cref="IDataSourceManager.SubstitutedFqlItemUpdated" />
        /// </summary>
        public event EventHandler<SubstitutedFqlUpdatedEventArgs> SubstitutedFqlItemUpdated;

        private void OnSubstitutedFqlItemUpdated(object sender, SubstitutedFqlUpdatedEventArgs args)
        {
            // Unlike the data update relays, the sender is replaced with this manager.
            SubstitutedFqlItemUpdated?.Invoke(this, args);
        }
        
        private void InvalidateOldDataSources()
        {
            // Clearing all three first means old handlers are removed and old realtime requests
            // cancelled before any new source subscribes.
            FqlDataSource = null;
            RealTimeDataSource = null;
            IntradayDataSource = null;
        }

        private void InvalidateOldAndCreateNewDataSources(DataSourceParameter para)
        {
            InvalidateOldDataSources();
            // The FQL source is created first; its setter raises
            // TransformationAppliedFqlItemUpdated straight away.
            FqlDataSource = CreateNewFqlDataSource(para);
            RealTimeDataSource = CreateRealTimeDataSource(para);
            IntradayDataSource = CreateNewIntradayDataSource(para);
        }

        private FqlDataSource CreateNewFqlDataSource(DataSourceParameter para)
        {
            // FQL is requested only with no parameters or with historical frequency; an intraday
            // parameter set therefore gets no FQL source.
            if ((para != null) && (para.Frequency.Type != FrequencyType.Historical))
            {
                return (null);
            }

            if (!AbsoluteDataItemDefinition.FqlDataItem.IsValid)
            {
                return null;
            }

            // Reading TransformedDataItemDefinition may trigger a formula cache lookup; the
            // original definitions are used if that read returns null.
            return new FqlDataSource(TransformedDataItemDefinition ?? OriginalFqlDefinitions, AbsoluteDataItemDefinition.Types, Ticker);
        }

        private RealTimeDataSource CreateRealTimeDataSource(DataSourceParameter para)
        {
            // Realtime needs explicit historical parameters, so the null-parameter rebuilds from
            // SetTicker and ApplyIntradayTransformation never create one.
            if ((para == null) || (para.Frequency.Type != FrequencyType.Historical))
            {
                return (null);
            }

            if (!_absoluteDataItemDefinition.RealTimeDataItem.IsValid)
            {
                return (null);
            }

            // Works out the currency in which the primary ticker's realtime data is requested,
            // based on the requested currency.
            var localTickerCurrency = CurrencyResolver.ResolveLocalCurrency(_tickerCache, Ticker, para.Currency);

            // The yield-curve item skips the FX-support check and the relative-transformation
            // handling below.
            if (AbsoluteDataItemDefinition.DataItemId == "yieldcurve(2.0)")
            {
                return CreateYieldCurveRealtimeDataSource(localTickerCurrency, para);
            }

            //If the first comparison is non-converted, then the RT-data source may need to be converted.
            if (!DataSourceHelper.TickerDoesSupportsRtFxConversionsForEndOfDayMode(Ticker, para.Currency, _tickerCache))
            {
                return (null);
            }

            // Only the first RelativeTransformation counts; any later ones do not affect the
            // realtime source.
            var firstRelevantRelTransformation = IntradayTransformations.OfType< RelativeTransformation>().FirstOrDefault();

            // The primary ticker uses its resolved local currency, while the relative ticker
            // starts from the requested currency and is resolved inside the helper.
            return firstRelevantRelTransformation == null
                ? new RealTimeDataSource(_services, _absoluteDataItemDefinition.RealTimeDataItem, AbsoluteDataItemDefinition.Types, Ticker,localTickerCurrency) 
                : CreateRelativeRealTimeDataSource(firstRelevantRelTransformation.RelativeTicker, localTickerCurrency, para.Currency);
        }

        private RealTimeDataSource CreateRelativeRealTimeDataSource(string relTicker, string targetCurrencyForPrimaryTicker, string targetCurrencyForRelativeTicker)
        {
            Contract.Requires(targetCurrencyForPrimaryTicker != null);
            Contract.Requires(targetCurrencyForRelativeTicker != null);
            Contract.Requires(relTicker != null);

            // The relative ticker must pass the same FX-support check as the primary one;
            // otherwise there is no realtime source at all.
            if (!DataSourceHelper.TickerDoesSupportsRtFxConversionsForEndOfDayMode(relTicker, targetCurrencyForRelativeTicker, _tickerCache))
            {
                return (null);
            }
            targetCurrencyForRelativeTicker = CurrencyResolver.ResolveLocalCurrency(_tickerCache, relTicker, targetCurrencyForRelativeTicker);
            return (new RelativeRealTimeDataSource(_services, _absoluteDataItemDefinition.RealTimeDataItem, AbsoluteDataItemDefinition.Types, Ticker, targetCurrencyForPrimaryTicker, relTicker, targetCurrencyForRelativeTicker));
        }

        private RealTimeDataSource CreateYieldCurveRealtimeDataSource(string targetCurrency, DataSourceParameter para)
        {
            Contract.Requires(targetCurrency != null);

            // we only want to subscribe to realtime requests for when yield curve is set to today
            if(para.StartDate.DateType == DateType.Contextual &&
               para.StartDate.DateEnum == ContextRelativeDateEnum.Today)
            {
                return new YieldCurveRealTimeDataSource(_services, _absoluteDataItemDefinition.RealTimeDataItem, AbsoluteDataItemDefinition.Types, Ticker, targetCurrency, OriginalFqlDefinitions);
            }

            return null;
        }

        private IntradayDataSource CreateNewIntradayDataSource(DataSourceParameter para)
        {
            // Intraday sources exist only for explicit intraday parameters, so historical requests
            // get FQL and realtime sources instead.
            if ((para == null) || (para.Frequency.Type != FrequencyType.Intraday))
            {
                return (null);
            }

            if (!_absoluteDataItemDefinition.IsIntradayValid)
            {
                return (null);
            }

            // A relative transformation with a null or empty relative ticker blocks the whole
            // intraday source.
            if (IntradayTransformations.OfType<RelativeTransformation>().Any(trans => string.IsNullOrEmpty(trans.RelativeTicker)))
            {
                return (null);
            }

            // Data is presented in the host's configured time zone; the lookup throws if
            // IHostSettingsService is missing.
            var displayTimeZoneInfo = _services.GetServiceOrThrow<IHostSettingsService>().TimeZone;

            return (new IntradayDataSource(_absoluteDataItemDefinition.IntradayDataItem, AbsoluteDataItemDefinition.Types, Ticker, IntradayTransformations, _tickerCache, _frequencyLimits, displayTimeZoneInfo));
        }

        /// <summary>
        ///     <see cref="DataVectorHelper.TranslateTypeIntoDataType" />
        /// </summary>
        public static DataType TranslateTypeIntoDataType(DataType defaultType, Type objectType)
        {
            // Date and DateTime defaults win over the runtime type. For example, Date with a
            // double object type still returns Date; any other default is mapped from objectType.
            if ((defaultType == DataType.Date) || (defaultType == DataType.DateTime))
            {
                return (defaultType);
            }

            return (DataVectorHelper.TranslateTypeIntoDataType(objectType));
        }

        private FqlDataSource _fqlDataSourcePrivate;
        private RealTimeDataSource _rtDataSourcePrivate;
        /// <summary>
        /// Null until the first RequestUpdate; ProcessUpdate and ProcessFqlDataSource check for
        /// that.
        /// </summary>
        private IntradayPreparationWrapper _intradayPreparationWrapper;
        private IntradayDataSource _intradayDataSourcePrivate;
        private IEnumerable<IIntradayTransformation> _intradayTransformations;
        private IReadOnlySeriesTransformationsList _seriesTransformationsList;
        /// <summary>
        /// True means _transformedDataItemDefinition must be rebuilt on its next read.
        /// </summary>
        private bool _needToResoveTransformations;

        /// <summary>
        /// Makes Dispose idempotent: a second call does nothing.
        /// </summary>
        private bool _disposed;

        #region IDisposable

        public void Dispose()
        {
            Dispose(true);
            // No finalizer is declared here, but suppressing finalization keeps the standard
            // pattern for derived classes.
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    // Disposal only cancels realtime requests; event handlers on the sources stay
                    // attached.
                    CancelAllRealTimeSubscriptions();
                }
                _disposed = true;
            }
        }

        #endregion
    }

    /// <summary>
    ///     EventHandler data type for DataManagerBaseUpdated event
    /// </summary>
    public class DataSourceUpdatedEventArgs : EventArgs
    {
        /// <summary>
        /// the new x,y types
        /// </summary>
        public DataTypes DataTypes { get; private set; }
        /// <summary>
        /// the update type
        /// </summary>
        public DataSourceUpdatedType UpdateType { get; private set; }
        /// <summary>
        /// the new datapoints
        /// </summary>
        public IEnumerable<DataPoint> Data { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public DataSourceUpdatedEventArgs(DataSourceUpdatedType updatedType, DataTypes types, IEnumerable<DataPoint> data)
        {
            // Types may be null, which is what the realtime relay passes; data must not be null.
            Contract.Requires(data != null);
            DataTypes = types;
            UpdateType = updatedType;
            Data = data;
        }
    }

    /// <summary>
    ///     Event args for the FqlDataSource
    /// </summary>
    public class FqlDataSourceUpdatedEventArgs : EventArgs
    {
        /// <summary>
        /// the new x,y types
        /// </summary>
        public DataTypes DataTypes { get; private set; }
        /// <summary>
        /// the new datapoints
        /// </summary>
        public IEnumerable<DataPoint> Data { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public FqlDataSourceUpdatedEventArgs(DataTypes types, IEnumerable<DataPoint> data)
        {
            // FQL updates must always carry both types and data, since the relay forwards them as
            // a full replacement.
            Contract.Requires(data != null);
            Contract.Requires(types != null);
            DataTypes = types;
            Data = data;
        }
    }

    /// <summary>
    ///     Event args for the TimeSalesDataSource
    /// </summary>
    public class TimeSalesDataSourceUpdatedEventArgs : EventArgs
    {
        /// <summary>
        /// the new x,y types
        /// </summary>
        public DataTypes DataTypes { get; private set; }
        /// <summary>
        /// the new datapoints
        /// </summary>
        public IEnumerable<DataPoint> Data { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public TimeSalesDataSourceUpdatedEventArgs(DataTypes types, IEnumerable<DataPoint> data)
        {
            // Same requirements as the FQL arguments, because time and sales updates are also
            // forwarded as ReplaceAll.
            Contract.Requires(data != null);
            Contract.Requires(types != null);
            DataTypes = types;
            Data = data;
        }
    }

    /// <summary>
    ///     Event args for the RealTimeDataSource
    /// </summary>
    public class RealTimeDataSourceUpdatedEventArgs : EventArgs
    {
        /// <summary>
        /// the new datapoints
        /// </summary>
        public IEnumerable<DataPoint> Data { get; private set; }
        /// <summary>
        /// the update type
        /// </summary>
        public DataSourceUpdatedType UpdatedType { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public RealTimeDataSourceUpdatedEventArgs(IEnumerable<DataPoint> data, DataSourceUpdatedType updatedType)
        {
            // Carries no types; the update type passes through unchanged to
            // DataSourceUpdatedEventArgs.
            Contract.Requires(data != null);
            Data = data;
            UpdatedType = updatedType;
        }
    }

    /// <summary>
    ///     EventHandler data type for TransformationAppliedFqlItemUpdated event
    /// </summary>
    public class TransformationAppliedFqlUpdatedEventArgs : EventArgs
    {
        /// <summary>
        ///     returns the new transformed series
        /// </summary>
        public FqlDataItemDefinitions TransformedFqlItem { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public TransformationAppliedFqlUpdatedEventArgs(FqlDataItemDefinitions transformed)
        {
            // Carries the FqlItem of a newly attached FQL source, so it is never null.
            Contract.Requires(transformed != null);
            TransformedFqlItem = transformed;
        }
    }

    /// <summary>
    ///     EventHandler data type for the substitutedFqlItemUpdated event
    /// </summary>
    public class SubstitutedFqlUpdatedEventArgs : EventArgs
    {
        /// <summary>
        ///     returns the new substituted series
        /// </summary>
        public FqlDataItemDefinitions SubstitutedFqlItem { get; private set; }

        /// <summary>
        ///     Constructor
        /// </summary>
        public SubstitutedFqlUpdatedEventArgs(FqlDataItemDefinitions substituted)
        {
            // Forwarded by OnSubstitutedFqlItemUpdated with this manager as the sender.
            Contract.Requires(substituted != null);
            SubstitutedFqlItem = substituted;
        }
    }
    
}

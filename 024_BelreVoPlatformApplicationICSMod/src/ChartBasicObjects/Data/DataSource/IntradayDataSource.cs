namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Application.Services;
    using Extensions.DoubleExtensions;
    using ICS_Data_Fetcher;
    using Model.ChartTypes;
    using NA = BelreVo.Platform.Application.ICS.Utilities.NA;

    /// <summary>
    /// The intraday data source.
    /// </summary>
    public class IntradayDataSource : IDisposable
    {
        #region Fields

        /// <summary>
        /// Defines the intraday data item definitions
        /// </summary>
        private readonly DataDefinition.IntradayDataItemDefinitions _itemDefs;

        /// <summary>
        /// Defines the data types.
        /// </summary>
        private readonly DataDefinition.DataTypes _dataTypes;

        /// <summary>
        /// Defines the ticker
        /// </summary>
        private readonly string _ticker;

        /// <summary>
        /// Defines the ticker metadata cache
        /// </summary>
        private readonly General.FetcherCache.TickerMetadata.TickerMetadataCache _tickerMetadataCache;

        /// <summary>
        /// Defines the fql limits service
        /// </summary>
        private readonly Model.Perquency.IFrequencyService _freqService;

        /// <summary>
        /// Defines the transformations
        /// </summary>
        private IEnumerable<Transformation.IIntradayTransformation> _transformations;

        /// <summary>
        /// Defines the relative transformation
        /// </summary>
        private Transformation.RelativeTransformation _relativeTransformation;

        /// <summary>
        /// Defines the index transformation
        /// </summary>
        private Transformation.IndexTransformation _indexTransformation;

        /// <summary>
        /// Defines the request
        /// </summary>
        private IntradayRequest _request;

        /// <summary>
        /// Defines the relative request
        /// </summary>
        private IntradayRequest _relRequest;

        /// <summary>
        /// Defines the timezone
        /// </summary>
        private TimeZoneInfo _timezone;

        /// <summary>
        /// Defines the disposed
        /// </summary>
        private bool _disposed;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="IntradayDataSource"/> class.
        /// </summary>
        /// <param name="defs">The defs<see cref="DataDefinition.IntradayDataItemDefinitions"/></param>
        /// <param name="types">The types<see cref="DataDefinition.DataTypes"/></param>
        /// <param name="ticker">The ticker<see cref="string"/></param>
        /// <param name="trans">The trans<see cref="IEnumerable{Transformation.IIntradayTransformation}"/></param>
        /// <param name="tickerMetadata">The tickerMetadata</param>
        /// <param name="freqLimits">The fql limits service</param>
        /// <param name="timezone"></param>
        public IntradayDataSource(
            DataDefinition.IntradayDataItemDefinitions defs,
            DataDefinition.DataTypes types,
            string ticker,
            IEnumerable<Transformation.IIntradayTransformation> trans,
            General.FetcherCache.TickerMetadata.TickerMetadataCache tickerMetadata,
            Model.Perquency.IFrequencyService freqLimits,
            TimeZoneInfo timezone)
        {
            Contract.Requires(defs != null);
            Contract.Requires(types != null);
            Contract.Requires(ticker != null);
            Contract.Requires(trans != null);
            Contract.Requires(tickerMetadata != null);
            Contract.Requires(null != freqLimits);

            // if the RawPrimaryField is passed as Type then make it a PrimaryField.
            var parsedDataType = types;
            // A RawPrimaryField type is stored as PrimaryField with the same Y type, so everything
            // after this point only ever sees PrimaryField.
            if (types.X == General.DataType.String)
            {
                parsedDataType = new DataDefinition.DataTypes(General.DataType.DateTime, types.Y);
            }

            _dataTypes = parsedDataType;
            _itemDefs = defs;
            _ticker = ticker;
            _transformations = trans;
            _tickerMetadataCache = tickerMetadata;
            _freqService = freqLimits;

            // Only the first relative transformation and the first index transformation are
            // tracked; any more of the same kind in the list are applied but never get factors.
            var relativeTrans = trans.OfType<Transformation.RelativeTransformation>();
            _relativeTransformation = relativeTrans.FirstOrDefault();
            var indexTrans = trans.OfType<Transformation.IndexTransformation>();
            _indexTransformation = indexTrans.FirstOrDefault();

            _request = null;
            _relRequest = null;
            _timezone = timezone;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Update data source
        /// </summary>
        /// <param name="igroup">The igroup<see cref="IntradayGroup"/></param>
        /// <param name="para">The para<see cref="DataSourceParameter"/></param>
        /// <param name="dateResolutionService"></param>
        public void RequestUpdate(
            IntradayGroup igroup,
            DataSourceParameter para,
            IDateResolutionService dateResolutionService)
        {
            Contract.Requires(igroup != null);
            Contract.Requires(para != null);
            Contract.Requires(para.Frequency.Type == General.FrequencyType.Intraday);

            // A request already pending blocks any new one until CancelRTRequest clears it;
            // invalid definitions or an empty ticker produce no request at all.
            if (!_itemDefs.IsValid
                || _request != null
                || _ticker == string.Empty)
            {
                return;
            }

            var period = new IntradayPeriod(
                para.StartDate, para.EndDate,
                para.Frequency,
                _freqService,
                dateResolutionService,
                _timezone);

            // The update type is fixed for the whole request, because every live callback is tied
            // to the frequency chosen here.
            var updateType = period.Frequency.Unit == IntradayFrequencyUnit.AllTicks
                ? DataSourceUpdatedType.Append
                : DataSourceUpdatedType.MergeInto;

            ISet<IntradayFieldInfo> fields = DataDefinition.IntradayDataItemDefinitions.GetIntradayFieldInfo(_itemDefs);
            // The comparison request has to exist before the primary request is added, because
            // ProcessUpdate reads the comparison result through _relRequest.
            AddDataModeRequests(igroup, fields, period, para.Currency, para.FillEmptyBins);

            // The currency is resolved for each ticker separately; the comparison request resolves
            // its own currency.
            var localCurrencyRef = CurrencyResolver.ResolveLocalCurrency(_tickerMetadataCache, _ticker, para.Currency);
            _request = new IntradayRequest(
                _ticker,
                localCurrencyRef,
                fields,
                period.StartDateTime,
                period.EndDateTime,
                period.Frequency,
                para.FillEmptyBins,
                result =>
                {
                    // Callbacks with errors, with no data or carrying snapshot results are
                    // dropped, so only incremental ticks reach the chart.
                    if (!ShouldProcessRealTimeResult(result)) return;

                    // Live ticks are pushed through the same transformation chain, including the
                    // factors from the latest historical update.
                    var xPrim = result.GetResultsOf(_itemDefs.X.RealTimeDataItem.RealTimeField);
                    var yPrim = result.GetResultsOf(_itemDefs.Y.RealTimeDataItem.RealTimeField);
                    var primList = DataVectorHelper.GetDataPointList(xPrim, yPrim, false);
                    primList = ApplyTransformationsOnData(primList);
                    OnDataSourceUpdated(
                        this,
                        new RealTimeDataSourceUpdatedEventArgs(primList, updateType)
                    );
                },
                SupportsRtFxConversion());

            igroup.AddRequest(_request);
        }

        /// <summary>
        /// Shoulds the process real time result.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <returns>True, if the message is valid</returns>
        private static bool ShouldProcessRealTimeResult(RTResult message)
        {
            Contract.Requires(message != null);

            if (message.Error)
            {
                return false;
            }

            if (!message.Any())
            {
                return false;
            }

            if (message.ContainsSnapshotMessageResults)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Adds all datamode requests.
        /// </summary>
        /// <param name="igroup">The IntradayGroup</param>
        /// <param name="fields">The intraday fields</param>
        /// <param name="period">The period</param>
        /// <param name="currency">The currency</param>
        /// <param name="fillEmptyBins">If empty bins should be filled</param>
        private void AddDataModeRequests(
            IntradayGroup igroup,
            ISet<IntradayFieldInfo> fields,
            IntradayPeriod period,
            string currency,
            bool fillEmptyBins)
        {
            Contract.Requires(igroup != null);
            Contract.Requires(fields != null);
            Contract.Requires(period != null);

            if (_relativeTransformation != null)
            {
                var relTicker = _relativeTransformation.RelativeTicker;
                var localCurrencyRef = CurrencyResolver.ResolveLocalCurrency(_tickerMetadataCache, relTicker, currency);
                _relRequest = new IntradayRequest(
                    relTicker,
                    localCurrencyRef,
                    fields,
                    period.StartDateTime,
                    period.EndDateTime,
                    period.Frequency,
                    fillEmptyBins,
                    result =>
                    {
                        // The comparison ticks are turned into relative values by the relative
                        // transformation itself, not by the full transformation chain.
                        if (!ShouldProcessRealTimeResult(result)) return;

                        // Both the X and Y fields are read from the comparison ticker's result,
                        // not from the primary ticker's.
                        var primList = SetRelativeTicksToRelativeTransformation(
                            result.GetResultsOf,
                            _relativeTransformation);

                        var updateType = period.Frequency.Unit == IntradayFrequencyUnit.AllTicks
                            ? DataSourceUpdatedType.Append
                            : DataSourceUpdatedType.MergeInto;

                        OnDataSourceUpdated(
                            this,
                            new RealTimeDataSourceUpdatedEventArgs(primList, updateType)
                        );
                    },
                    SupportsRtFxConversion(_tickerMetadataCache, relTicker));

                igroup.AddRequest(_relRequest);
            }
        }

        /// <summary>
        /// Processes the update.
        /// </summary>
        /// <param name="igroup">The igroup<see cref="IntradayGroup"/></param>
        public void ProcessUpdate(IntradayGroup igroup)
        {
            Contract.Requires(igroup != null);

            if (_request == null)
            {
                return;
            }

            // Historical data is read from the TimeSales fields, whereas live callbacks read from
            // the RealTime fields of the same item definitions.
            var xPrim = igroup.GetResult(_request).GetResult(_itemDefs.X.TimeSalesDataItem.TimeSalesField);
            var yPrim = igroup.GetResult(_request).GetResult(_itemDefs.Y.TimeSalesDataItem.TimeSalesField);
            var list = DataVectorHelper.GetDataPointList(xPrim, yPrim, false);

            // Factors must be refreshed from the full historical result before the transformations
            // run, or the new data would be scaled with the previous factors.
            AddExtraInformationToDataModeTransformations(igroup, list);

            // Each transformation receives the previous one's output, so the order of
            // _transformations is the order of application.
            list = ApplyTransformationsOnData(list);

            OnDataSourceUpdated(this, new TimeSalesDataSourceUpdatedEventArgs(_dataTypes, list));
        }

        /// <summary>
        /// Cancel pending request.
        /// </summary>
        public virtual void CancelRTRequest()
        {
            // Each request is cancelled and then cleared, which lets RequestUpdate add new
            // requests afterwards and makes repeated calls do nothing.
            if (_request != null)
            {
                _request.CancelRequest();
                _request = null;
            }

            if (_relRequest != null)
            {
                _relRequest.CancelRequest();
                _relRequest = null;
            }
        }

        #endregion Public Methods

        #region Private Methods

        /// <summary>
        /// Apply transformation to data source
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        private IEnumerable<DataPoint> ApplyTransformationsOnData(IEnumerable<DataPoint> data)
        {
            Contract.Requires(data != null);

            foreach (var trans in _transformations)
            {
                // The "Value" key wraps each stage's output as the single series for the next one;
                // ToArray materializes the previous stage so it is not evaluated lazily over and
                // over.
                data = trans.TransformRT(
                    new Dictionary<string, DataPoint[]> {
                        {"Value", data.ToArray() }
                    }
                );
            }

            return data;
        }

        /// <summary>
        /// Sets as relative ticks to relative transformation.
        /// </summary>
        /// <param name="getDataFromResult">The get data from result.</param>
        /// <param name="relTrans">The relative transformation</param>
        /// <returns>A collection of data points</returns>
        private IEnumerable<DataPoint> SetRelativeTicksToRelativeTransformation(
            Func<string, IEnumerable<ResultData>> getDataFromResult,
            Transformation.RelativeTransformation relTrans)
        {
            Contract.Requires(getDataFromResult != null);
            Contract.Requires(relTrans != null);

            var yPrim = getDataFromResult(_itemDefs.Y.RealTimeDataItem.RealTimeField);
            var xRaw = getDataFromResult(_itemDefs.X.RealTimeDataItem.RealTimeField);
            var raw = DataVectorHelper.GetDataPointList(xRaw, yPrim, false);
            var primList = relTrans.SetRelativeValue(raw);
            return primList;
        }

        /// <summary>
        /// Adds extra information to data mode transformations.
        /// </summary>
        /// <param name="igroup"></param>
        /// <param name="primList">The primary list<see cref="IEnumerable{DataPoint}"/></param>
        private void AddExtraInformationToDataModeTransformations(
            IntradayGroup igroup,
            IEnumerable<DataPoint> primList)
        {
            Contract.Requires(igroup != null);
            Contract.Requires(primList != null);

            // The index factor comes from the primary series alone, while the relative factor also
            // needs the comparison request's result, so the two are computed separately.
            CalculateIndexFactorAndSetToIndexTransformation(primList.Select(p => p.Y));

            CalculateRelativeFactorAndSetToRelativeTransformation(igroup, primList);
        }

        /// <summary>
        /// Calculates the index factor and sets the value to index transformation.
        /// </summary>
        /// <param name="yPrimList">The y primary list</param>
        private void CalculateIndexFactorAndSetToIndexTransformation(IEnumerable<ResultData> yPrimList)
        {
            Contract.Requires(yPrimList != null);

            if (_indexTransformation == null)
            {
                return;
            }

            // Only the first Y value anchors the index; an empty list falls back to the NA
            // placeholder, so the factor stays NA instead of throwing.
            double yVal = (yPrimList.FirstOrDefault() ?? ResultData.NaData).ValueAs<double>();
            double indexValue = _indexTransformation.IndexValue;
            // An index value of (almost) zero is treated as unset and replaced by the default, so
            // every point would not scale to zero.
            indexValue = indexValue.AlmostEqual(0) ? IndexInfo.DefaultIndexValue() : indexValue;
            double runningFactor = NA.Val;
            // The factor is only computed when both operands are real numbers and the first price
            // is non-zero. Example: index value 100 and first price 25 give a factor of 4, so a
            // later price of 30 is shown as 120.
            if (yVal != NA.Val && indexValue != NA.Val && !yVal.AlmostEqual(0))
            {
                runningFactor = indexValue / yVal;
            }

            // The transformation is immutable, so a new instance carrying the factor replaces the
            // old one at the same position; keeping the position keeps the order in which
            // transformations are applied.
            var transList = _transformations.ToList();
            var idx = transList.IndexOf(_indexTransformation);

            _indexTransformation = new Transformation.IndexTransformation(
                _indexTransformation.IndexValue,
                _indexTransformation.IndexStartDate,
                _indexTransformation.ParentObjectType,
                runningFactor);

            // IndexOf relies on reference equality with the instance picked in the constructor or
            // stored here on the previous call; if the list ever lost that instance, idx would be
            // -1 and this assignment would throw.
            transList[idx] = _indexTransformation;
            _transformations = transList;
        }

        /// <summary>
        /// Calculates the relative factor and sets the value to relative transformation.
        /// </summary>
        /// <param name="igroup">The igroup.</param>
        /// <param name="primList">The primary list.</param>
        private void CalculateRelativeFactorAndSetToRelativeTransformation(
            IntradayGroup igroup,
            IEnumerable<DataPoint> primList)
        {
            Contract.Requires(igroup != null);
            Contract.Requires(primList != null);

            if (_relativeTransformation == null)
            {
                return;
            }

            // _relRequest is set whenever a relative transformation exists, because RequestUpdate
            // adds the relative request before the primary one.
            var resp = igroup.GetResult(_relRequest);

            var yPrim = resp.GetResult(_itemDefs.Y.TimeSalesDataItem.TimeSalesField);

            var relList = DataVectorHelper.GetDataPointList(
                resp.GetResult(_itemDefs.X.TimeSalesDataItem.TimeSalesField),
                yPrim,
                false);

            // The factor ties the primary series to the comparison series so that relative values
            // start from IndexedValue.
            var runningFactor = Transformation.RelativeTransformation.CalculateRelativeFactor(
                primList,
                relList,
                _relativeTransformation.IndexedValue);

            var transList = _transformations.ToList();
            var idx = transList.IndexOf(_relativeTransformation);

            // All settings are copied unchanged and only the running factor is new, so live
            // updates that follow use the factor from the latest historical result.
            _relativeTransformation = new Transformation.RelativeTransformation(
                _relativeTransformation.IndexedStartDate,
                _relativeTransformation.IndexedValue,
                _relativeTransformation.RelativeTicker,
                _relativeTransformation.CalculationMethod,
                _relativeTransformation.ParentObjType,
                runningFactor,
                _relativeTransformation.TransFormationBase);

            // As with the index transformation, the swap depends on the stored instance still
            // being in the list, and it keeps the order in which transformations are applied.
            transList[idx] = _relativeTransformation;
            _transformations = transList;

            // The returned points are discarded here; the call is made for whatever
            // SetRelativeValue does inside the new transformation with the comparison ticks.
            SetRelativeTicksToRelativeTransformation(igroup.GetResult(_relRequest).GetResult, _relativeTransformation);
        }

        /// <summary>
        /// Asks the ticker metadata cache if the real-time FX conversion of this data source is supported.
        /// </summary>
        /// <returns>
        /// True, if the real-time FX conversion of this instance of a data source supports real-time FX conversion, false otherwise.
        /// </returns>
        private bool SupportsRtFxConversion() =>
            SupportsRtFxConversion(_tickerMetadataCache, _ticker);

        /// <summary>
        /// Asks the ticker metadata cache if the real-time FX conversion of a single data source supports real-time FX conversion.
        /// </summary>
        /// <param name="tickerMetadataCache">
        /// The ticker metadata cache.
        /// </param>
        /// <param name="ticker">
        /// The intraday data source ticker.
        /// </param>
        /// <returns>
        /// True, if the real-time FX conversion supports real-time FX conversion, false otherwise.
        /// </returns>
        public static bool SupportsRtFxConversion(
            General.FetcherCache.TickerMetadata.TickerMetadataCache tickerMetadataCache,
            string ticker)
        {
            Contract.Requires(tickerMetadataCache != null);
            Contract.Requires(ticker != null);

            // Real-time FX conversion needs a known real-time exchange currency for the ticker as
            // well as support from the real-time data source.
            return
                tickerMetadataCache.GetMetadata(ticker).RtExchangeCurrencyIsoCode != NA.Val &&
                RealTimeDataSource.SupportsRtFxConversion(tickerMetadataCache, ticker);
        }

        #endregion

        #region Events

        /// <summary>
        /// Defines the TimeSalesDataSourceUpdated
        /// </summary>
        public event EventHandler<TimeSalesDataSourceUpdatedEventArgs> TimeSalesDataSourceUpdated;

        /// <summary>
        /// The OnDataSourceUpdated
        /// </summary>
        /// <param name="sender">The sender<see cref="object"/></param>
        /// <param name="args">The args<see cref="TimeSalesDataSourceUpdatedEventArgs"/></param>
        private void OnDataSourceUpdated(object sender, TimeSalesDataSourceUpdatedEventArgs args)
        {
            Contract.Requires(args != null);

            // The handler is read once by the null-conditional call, so removing the last
            // subscriber between the check and the call does no harm.
            TimeSalesDataSourceUpdated?.Invoke(sender, args);
        }

        /// <summary>
        /// Defines the RealTimeDataSourceUpdated
        /// </summary>
        public event EventHandler<RealTimeDataSourceUpdatedEventArgs> RealTimeDataSourceUpdated;

        /// <summary>
        /// The OnDataSourceUpdated
        /// </summary>
        /// <param name="sender">The sender<see cref="object"/></param>
        /// <param name="args">The args<see cref="RealTimeDataSourceUpdatedEventArgs"/></param>
        private void OnDataSourceUpdated(object sender, RealTimeDataSourceUpdatedEventArgs args)
        {
            Contract.Requires(args != null);

            RealTimeDataSourceUpdated?.Invoke(sender, args);
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes a second Dispose call do nothing; requests are only cancelled on
            // explicit disposal, never from a finalizer.
            if (!_disposed)
            {
                if (disposing)
                {
                    CancelRTRequest();
                }

                // Indicate that the instance has been disposed.
                _disposed = true;
            }
        }

        #endregion
    }

    /// <summary>
    /// Defines the <see cref="IntradayPreparationWrapper" />
    /// </summary>
    public abstract class IntradayPreparationWrapper
    {
        #region Fields

        /// <summary>
        /// Defines the dataItem
        /// </summary>
        protected readonly DataDefinition.DataItemDefinition _dataItem;

        /// <summary>
        /// Defines the ticker
        /// </summary>
        protected readonly string _ticker;

        /// <summary>
        /// Defines the transformations
        /// </summary>
        protected readonly IEnumerable<Transformation.IIntradayTransformation> _transformations;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="IntradayPreparationWrapper"/> class.
        /// </summary>
        /// <param name="dataItem">The dataItem<see cref="DataDefinition.DataItemDefinition"/></param>
        /// <param name="ticker">The ticker<see cref="string"/></param>
        /// <param name="trans">The trans<see cref="IEnumerable{Transformation.IIntradayTransformation}"/></param>
        protected IntradayPreparationWrapper(DataDefinition.DataItemDefinition dataItem, string ticker, IEnumerable<Transformation.IIntradayTransformation> trans)
        {
            Contract.Requires(dataItem != null);
            Contract.Requires(ticker != null);
            Contract.Requires(trans != null);

            _dataItem = dataItem;
            _ticker = ticker;
            _transformations = trans;
        }

        #endregion

        #region Methods

        /// <summary>
        /// Requests the update.
        /// </summary>
        /// <param name="fqlRequests"></param>
        /// <param name="dsp"></param>
        /// <param name="oldDateFormula"></param>
        /// <param name="parsedDateFormula"></param>
        public abstract void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp, string oldDateFormula, string parsedDateFormula);

        /// <summary>
        /// The ProcessUpdate
        /// </summary>
        /// <param name="fqlRequests">The fqlRequests<see cref="DataRequestGroup"/></param>
        /// <param name="last">The last<see cref="DataPoint"/></param>
        /// <param name="trans">The trans<see cref="List{Transformation.IIntradayTransformation}"/></param>
        /// <returns>The <see cref="bool"/></returns>
        public abstract bool ProcessUpdate(DataRequestGroup fqlRequests, DataPoint last, out List<Transformation.IIntradayTransformation> trans);

        /// <summary>
        /// The CaresAboutFql
        /// </summary>
        /// <returns>The <see cref="bool"/></returns>
        public virtual bool CaresAboutFql() => true;

        #endregion
    }
}

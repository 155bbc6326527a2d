/*
 * Gathers the extra series a price chart needs besides close prices (high, low, volume and total
 * return) for the chart's primary price series or for a comparison ticker. PcmSeriesData holds the
 * date and close vectors and asks PcmDataFactory for one PcmDatum per extra series; each datum
 * wraps a chart data object and a flag telling whether it must be fetched. Fetching has two phases
 * over one DataRequestGroup: QueueDataFetch adds requests to the group, and UpdateData, called
 * afterwards with the same group, processes the results. The factory also keeps its own standalone
 * volume series and only processes a group it has itself submitted.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model.PcmHelpers
{
    /// <summary>
    /// A fixed set of series kinds, each naming the entry looked up in the state's series
    /// collection; High and Low use the subclass so they also carry the label used to match
    /// existing chart data.
    /// </summary>
    internal class PcmDataType
    {
        public static readonly OHLCDataType Low = new OHLCDataType("Low", "Low");
        public static readonly OHLCDataType High = new OHLCDataType("High", "High");

        public static readonly PcmDataType Volume = new PcmDataType("Volume");
        public static readonly PcmDataType Return = new PcmDataType("Total Return");

        private readonly string _seriesType;

        public string GetSeriesType()
        {
            return _seriesType;
        }

        /// <summary>
        /// Protected, so the static instances and the subclass are the only ways to obtain a value.
        /// </summary>
        protected PcmDataType(string seriesType)
        {
            _seriesType = seriesType;
        }
    }

    /// <summary>
    /// Adds the Y label that CreateOHLCDatum compares against the price series' active data.
    /// </summary>
    internal class OHLCDataType : PcmDataType
    {
        private readonly string _seriesLabel;

        public string GetSeriesLabel()
        {
            return _seriesLabel;
        }

        public OHLCDataType(string seriesType, string seriesLabel) : base(seriesType)
        {
            _seriesLabel = seriesLabel;
        }
    }

    /// <summary>
    /// Creates or reuses the data objects behind each PcmDatum and drives the standalone volume
    /// series.
    /// </summary>
    public class PcmDataFactory
    {
        private readonly ICS_State _state;
        private readonly ICS_PriceChart _chart;

        /// <summary>
        /// Created by GetOrCreateVolumeData the first time no usable volume series is found on the
        /// chart, then kept for this factory's lifetime.
        /// </summary>
        private ICS_VolumeSeries _pcmVolumeSeries;
        /// <summary>
        /// Records the last group for which RequestUpdate actually submitted volume requests;
        /// ProcessUpdate compares against it.
        /// </summary>
        private DataRequestGroup _lastRequestGroup;
        private bool _submittedRequest;

        private bool TryGetPriceSeries(out ICS_Series series)
        {
            series = null;

            // if the pcm is missing, there is nothing to return
            if (null == _chart.PcmPlot)
            {
                return false;
            }

            // Takes the first primary series whose Type is "Price"; the result is false, with
            // series null, if the plot is missing or holds no such series.
            series = _chart.PcmPlot.GetPrimarySeriesList().FirstOrDefault(s => s.Type == "Price");

            return series != null;
        }

        private void UpdateFqlSubmissionCheckpoint(DataRequestGroup fqlRequests)
        {
            _lastRequestGroup = fqlRequests;
            _submittedRequest = true;
        }

        private bool DidSubmitFqlRequest(DataRequestGroup fqlRequestGroup)
        {
            // Once a submission has happened the flag stays true, so this reduces to whether the
            // group equals the one submitted last; a group passed to RequestUpdate while no price
            // series exists is never recorded.
            return _lastRequestGroup == fqlRequestGroup && _submittedRequest;
        }

        private ICS_Data CreateDataHelper(PcmDataType dataType, PcmSeriesData dataOwner)
        {
            // The series definition and the date series come from the state's series collection;
            // the date series' arguments plus this kind's arguments form the chart info, with both
            // labels left empty.
            var seriesInfo = _state.GetSeriesCollection().getSeries(dataType.GetSeriesType());

            var dateArgs = _state.GetSeriesCollection().getDateSeries().getArgs();
            var seriesArgs = seriesInfo.getArgs();

            var descriptor = new FdsChartInfo(
                                    DataSourceLabelInfo.Empty,
                                    DataSourceLabelInfo.Empty,
                                    Attributes.GetAttrsAsDictionary(dateArgs), 
                                    Attributes.GetAttrsAsDictionary(seriesArgs));

            var seriesDataSourceDescriptor =
                new DataSourceDescriptor(
                    seriesInfo.Behavior.PrimaryDataSourceReference.DataSource.Definition,
                    descriptor);

            // The object is tied to NoopAxis rather than a chart axis; its ticker and frequency
            // are then taken from the owner, so it fetches the same instrument at the frequency
            // the price series resolved to.
            var dataObj = ICS_Factories.CreateDataObject(_state, seriesDataSourceDescriptor, "PCM DATA, NOT A TARGET FDSCHART DATA", NoopAxis.Instance, true);

            dataObj.SetTicker(dataOwner.Ticker);

            dataObj.UpdateIndividualFrequency(dataOwner.ResolvedFrequency);

            return dataObj;
        }

        private PcmDatum CreatePcmDatum(PcmDataType dataType, PcmSeriesData dataOwner)
        {
            // A freshly built object holds no data yet, so the datum is marked as needing a fetch.
            return new PcmDatum(CreateDataHelper(dataType, dataOwner), dataOwner, this, true);
        }

        private PcmDatum CreateOHLCDatum(PcmSeriesData dataOwner, OHLCDataType ohlcData)
        {
            // If the price series already holds data labelled like this kind, for example "High",
            // it is reused and marked as not needing a fetch; otherwise a new object is built and
            // will be fetched.
            var ohlcObj = dataOwner.Series.ActiveIcsData.FirstOrDefault(child => child.Y.Label == ohlcData.GetSeriesLabel());
            if (null == ohlcObj)
            {
                return CreatePcmDatum(ohlcData, dataOwner);
            }
            return new PcmDatum(ohlcObj, dataOwner, this, false);
        }

        public void RequestUpdate(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null);

            ICS_Series series;
            if (TryGetPriceSeries(out series))
            {
                // This PcmSeriesData only supplies ticker and frequencies to
                // GetOrCreateVolumeData.
                var dataOwner = new PcmSeriesData(series, _chart, _state, this);

                if (_pcmVolumeSeries == null)
                {
                    // This may return early when the chart already has an up-to-date volume series
                    // for the ticker; _pcmVolumeSeries then stays null and nothing is requested
                    // below.
                    GetOrCreateVolumeData(dataOwner);
                }

                if (_pcmVolumeSeries != null)
                {
                    // Frequency and ticker are synced on every request, because
                    // GetOrCreateVolumeData sets the ticker only when it first creates the series.
                    _pcmVolumeSeries.Frequency = series.Frequency;
                    _pcmVolumeSeries.SetTicker(_chart.PrimaryTicker);

                    _pcmVolumeSeries.RequestUpdate(true, fqlRequests);

                    // The checkpoint is recorded only here, after a request was actually
                    // submitted.
                    UpdateFqlSubmissionCheckpoint(fqlRequests);
                }
            }
        }

        public void ProcessUpdate(DataRequestGroup fqlRequests)
        {
            Contract.Requires(fqlRequests != null);

            // A group this factory never submitted to is skipped.
            if (_pcmVolumeSeries != null && DidSubmitFqlRequest(fqlRequests))
            {
                _pcmVolumeSeries.ProcessUpdate(true, fqlRequests);
            }
        }

        public PcmDataFactory(ICS_PriceChart chart, ICS_State state)
        {
            Contract.Requires(state != null);
            Contract.Requires(chart != null);

            _chart = chart;
            _state = state;
        }

        public PcmDatum GetOrCreateHighData(PcmSeriesData dataOwner)
        {
            return CreateOHLCDatum(dataOwner, PcmDataType.High);
        }

        public PcmDatum GetOrCreateLowData(PcmSeriesData dataOwner)
        {
            return CreateOHLCDatum(dataOwner, PcmDataType.Low);
        }

        public PcmDatum GetOrCreateVolumeData(PcmSeriesData dataOwner)
        {
            var volumeData = (PcmDatum)null;

            var ourVolumeSeries = default(ICS_VolumeSeries);
            // Looks for the first primary volume series on the chart with the owner's ticker and
            // wraps its default data source without marking it for a fetch.
            foreach (var volumeSeries in _chart.GetAllPrimarySeries().OfType<ICS_VolumeSeries>())
            {
                if (volumeSeries.GetTicker() == dataOwner.Ticker)
                {
                    // Note the volume series might be in a stale state: 
                    //     the very first time we request we don't know what frequency resolves, so his is the closest we can currently get
                    ourVolumeSeries = volumeSeries;
                    volumeData = new PcmDatum(ourVolumeSeries.GetDefaultPrimaryDataSource(), dataOwner, this, false);
                    break;
                }
            }

            // Happy path: cached volume data exists at the correct time series!  Do no more work.
            if (null != volumeData && volumeData.Values != null && ourVolumeSeries.GetFullyResolvedFrequency() == dataOwner.ResolvedFrequency)
            {
                return volumeData;
            }

            // Otherwise we need to (re)build the series
            var needsUpdate = false;
            if (_pcmVolumeSeries == null)
            {
                // create Series
                ISeriesLibrary lib = _state.ServiceProvider.GetServiceOrThrow<ISeriesLibrary>();
                SeriesBehavior threw;
                lib.TryGetSeries("Volume", out threw);
                // The volume behavior taken from the series library seeds the SeriesInfo for the
                // new series.
                var hisPcmVolSeriesInfo = new SeriesInfo(threw);

                // Built with empty name, data and drawing lists and bound to NoopAxis, so it is
                // not attached to a drawn axis.
                _pcmVolumeSeries = (ICS_VolumeSeries)ICS_Factories.CreateSeriesObject(_state, hisPcmVolSeriesInfo, "PCM_VOLUME_SERIES", new List<string>(), new List<ICS_Data>(), "VOLUME SERIES NOT FOR ALVATEC CHART", true, new List<SeriesDrawingData>(), NoopAxis.Instance, EndOfLineLabelsType.None, ICS_Factories.SeriesNameOption.EnsureUniqueName, null);

                // style the default series
                // General information style data should match existing defaults from PerformanceChartToChartMetadataConverter
                _pcmVolumeSeries.ChangeDrawStyle(new IcsDrawStyle(LineDrawStyleCategory.Instance, BelreVo.Interop.WelleDor.DrawStyle.FC_DRAW_BARS));

                // set frequency
                _pcmVolumeSeries.Frequency = dataOwner.SeriesFrequencySetting;

                _pcmVolumeSeries.SetTicker(dataOwner.Ticker);

                needsUpdate = true;
            }

            // Detect staleness
            if (_pcmVolumeSeries.GetFullyResolvedFrequency() != dataOwner.ResolvedFrequency)
            {
                _pcmVolumeSeries.Frequency = dataOwner.SeriesFrequencySetting;
                needsUpdate = true;
            }

            // needsUpdate is true after creation or a frequency reset; otherwise the existing data
            // is reused without a refetch.
            volumeData = new PcmDatum(_pcmVolumeSeries.GetDefaultPrimaryDataSource(), dataOwner, this, needsUpdate);

            return volumeData;
        }

        public PcmDatum GetOrCreateReturnData(PcmSeriesData dataOwner)
        {
            // Total return always gets a new object that needs a fetch; nothing on the chart is
            // reused.
            return CreatePcmDatum(PcmDataType.Return, dataOwner);
        }
    }

    /// <summary>
    /// One extra series for a PcmSeriesData, backed either by a chart data object or, for Empty, by
    /// a plain local list.
    /// </summary>
    public class PcmDatum
    {
        /// <summary>
        /// Set only by the constructors, so a datum never switches between needing and not needing
        /// an update; owners replace datums rather than reset them.
        /// </summary>
        private bool _needsUpdate;
        private readonly PcmSeriesData _owner;
        // ReSharper disable once NotAccessedField.Local
        private readonly PcmDataFactory _factory;
        private readonly ICS_Data _dataObj;

        public bool NeedsUpdate()
        {
            return _needsUpdate;
        }

        public static PcmDatum Empty
        {
            // Each access returns a new instance with its own empty list and no update pending, so
            // Empty fields never share a list.
            get { return new PcmDatum(); }
        }

        private IList<DataPoint> _values = Enumerable.Empty<DataPoint>().ToList();
        public IList<DataPoint> Values
        {
            get
            {
                if (null == _dataObj)
                {
                    return _values;
                }
                // Each read copies the object's scaled points into a new list; changing the
                // returned list does not alter the data object, which only the setter does.
                var values = _dataObj.GetScaledDataPoints().ToList();

                return values;
            }
            internal set
            {
                // With a data object the setter replaces all its points; only an Empty datum
                // stores the list itself.
                if (null != _dataObj)
                {
                    _dataObj.ReplaceAllDataPoints(value);
                    return;
                }
                _values = value;
            }
        }

        private PcmDatum()
        {
            _needsUpdate = false;
        }

        public PcmDatum(ICS_Data dataObj,
            PcmSeriesData owner, PcmDataFactory factory, bool needsUpdate)
        {
            if (dataObj == null)
            {
                throw new ArgumentNullException("dataObj", "ICS_Data parameter cannot be null");
            }
            if (owner == null)
            {
                throw new ArgumentNullException("owner", "Owner parameter cannot be null");
            }
            if (factory == null)
            {
                throw new ArgumentNullException("factory", "Factory parameter cannot be null");
            }
            _dataObj = dataObj;
            _needsUpdate = needsUpdate;
            _owner = owner;
            _factory = factory;
        }

        public void QueueDataFetch(DataRequestGroup fqlRequests)
        {
            // Callers check NeedsUpdate first; an unneeded call throws instead of being ignored.
            if (!_needsUpdate)
            {
                throw new InvalidOperationException(@"Tried to queue an unnecessary or invalid update");
            }

            // Adds this object's requests to the shared group; the results are applied later by
            // UpdateData with the same group.
            _dataObj.RequestUpdate(false, fqlRequests);
        }

        public void UpdateData(DataRequestGroup fqlRequests)
        {
            if (!_needsUpdate)
            {
                throw new InvalidOperationException(@"Tried to process an unnecessary or invalid update");
            }

            _dataObj.RunStandaloneUpdate(fqlRequests);
        }
    }

    /// <summary>
    /// Data for one charted instrument: ticker, display name, frequencies, date and close vectors,
    /// plus the high, low, volume and return datums filled by QueueDataFetch.
    /// </summary>
    public class PcmSeriesData : IPcmSeriesData
    {
        // ReSharper disable once NotAccessedField.Local
        private readonly PcmDataFactory _dataFactory;
        private ICS_State _state;
        private ICS_PriceChart _priceChart;

        public string Ticker { get; private set; }

        public string IdName { get; private set; }

        /// <summary>
        /// The only frequency property that can be set from outside.
        /// </summary>
        public FrequencySetting ResolvedFrequency { get; set; }

        public FrequencySetting SeriesFrequencySetting { get; private set; }

        /// <summary>
        /// The current index value;0 means the series starts on 0, 100 means series starts on 100 (as of August 2014, never less than 0)
        /// </summary>
        public double IndexValue
        {
            get
            {
                // Falls back to 100 when there is no series or its parent is not a plot; otherwise
                // the plot's effective index value is returned.
                if (Series == null)
                {
                    return 100d;
                }
                var plot = Series.Parent as ICS_Plot;
                if (plot == null)
                {
                    return 100d;
                }
                else
                {
                    return plot.EffectiveCalculatedIndexValue;
                }
            }
        }

        public IList<DataPoint> DateDataVector { get; private set; }

        /// <summary>
        /// Values of close price across the entire series
        /// </summary>
        public IList<DataPoint> CloseDataVector { get; private set; }

        /// <summary>
        /// Values of high price across the entire series
        /// </summary>
        public IList<DataPoint> HighDataVector { get { return _highData.Values; } }

        /// <summary>
        /// Values of low price across the entire series
        /// </summary>
        public IList<DataPoint> LowDataVector { get { return _lowData.Values; } }

        /// <summary>
        /// Volume across the entire series
        /// </summary>
        public IList<DataPoint> VolumeDataVector { get { return _volumeData.Values; } }

        /// <summary>
        /// Return Data across the entire series, Total Return Mode only.
        /// </summary>
        public IList<DataPoint> ReturnDataVector { get { return _returnData.Values; } set { _returnData.Values = value; } }

        /// <summary>
        /// The data provider this was constructed with (or null if constructed without)
        /// </summary>
        public ICS_Series Series { get; private set; }

        #region Data

        /// <summary>
        /// All four start as Empty, so the vectors read as empty lists until QueueDataFetch
        /// replaces them.
        /// </summary>
        private PcmDatum _highData = PcmDatum.Empty;
        private PcmDatum _lowData = PcmDatum.Empty;
        private PcmDatum _volumeData = PcmDatum.Empty;
        private PcmDatum _returnData = PcmDatum.Empty;

        #endregion

        public PcmSeriesData(ICS_Series series, ICS_PriceChart priceChart, ICS_State state, PcmDataFactory dataFactory)
        {
            Series = series;
            _priceChart = priceChart;
            _state = state;
            _dataFactory = dataFactory;

            // With no series only the references are kept; Ticker, IdName, frequencies and vectors
            // stay null.
            if (series == null)
            {
                return;
            }

            Ticker = series.GetTicker();
            // The display name comes from the ticker metadata cache; GetServiceOrThrow throws if
            // that service is not available.
            IdName = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().
                GetMetadata(Ticker).CompanyName;
            ResolvedFrequency = series.GetFullyResolvedFrequency();
            SeriesFrequencySetting = series.Frequency;

            var seriesData = series.GetDefaultPrimaryDataSource();
            // Both vectors are read from the same data source and each value is put into both
            // coordinates, so a point at X = t, Y = 42 gives date point (t, t) and close point
            // (42, 42).
            var dateDataVector = seriesData.GetScaledDataPoints().Select(item => new DataPoint(item.X.Value, item.X.Value)).ToList();
            var closeDataVector = seriesData.GetScaledDataPoints().Select(item => new DataPoint(item.Y.Value, item.Y.Value)).ToList();

            DateDataVector = dateDataVector;
            CloseDataVector = closeDataVector;
        }

        /// <summary>
        /// Used for comparison and ensemble series.  Does not set a backing ICS_Series object for the PCM data or daily data.
        /// </summary>
        /// <param name="tickerIn"></param>
        /// <param name="data"></param>
        /// <param name="priceChart"></param>
        /// <param name="state"></param>
        public PcmSeriesData(string tickerIn, ICS_Data data, ICS_PriceChart priceChart, ICS_State state)
        {
            _priceChart = priceChart;
            _state = state;
            // Builds its own factory and sets no Series, so getHasHLVData is false and only total
            // return can be fetched for this object.
            _dataFactory = new PcmDataFactory(priceChart, state);
            Ticker = tickerIn;
            IdName = _state.ServiceProvider.GetServiceOrThrow<TickerMetadataCache>().
                GetMetadata(Ticker).CompanyName;

            // A null data object leaves the frequency and close vector null.
            if (data == null)
            {
                return;
            }

            ResolvedFrequency = data.Frequency;
            // Close points are taken as they are, unlike the first constructor, which copies Y
            // into both coordinates.
            CloseDataVector = data.GetScaledDataPoints().ToList();
        }

        private bool HasComparisonIDs()
        {
            return _priceChart.ComparisonIdentifiersState.Identifiers.Any();
        }

        private bool getHasHLVData()
        {
            // High, low and volume apply only with a backing series, in ABS_MODE, and with no
            // comparison identifiers on the chart.
            return (Series != null && 
                _priceChart.DataMode == BelreVo.Platform.Application.ICS.General.DataMode.ABS_MODE && 
                ! this.HasComparisonIDs());
        }

        public void QueueDataFetch(DataRequestGroup fqlRequests)
        {
            if (this.getHasHLVData())
            {
                // Datums are replaced on every call, so UpdateData acts on the set from the most
                // recent QueueDataFetch.
                _highData = _dataFactory.GetOrCreateHighData(this);
                _lowData = _dataFactory.GetOrCreateLowData(this);
                _volumeData = _dataFactory.GetOrCreateVolumeData(this);

                if (_highData.NeedsUpdate())
                {
                    _highData.QueueDataFetch(fqlRequests);
                }
                if (_lowData.NeedsUpdate())
                {
                    _lowData.QueueDataFetch(fqlRequests);
                }
                if (_volumeData.NeedsUpdate())
                {
                    _volumeData.QueueDataFetch(fqlRequests);
                }
            }

            // Return data depends only on the data mode, so objects built for comparisons without
            // a series get it too.
            if (_priceChart.DataMode == BelreVo.Platform.Application.ICS.General.DataMode.ABS_MODE)
            {
                _returnData = _dataFactory.GetOrCreateReturnData(this);
                if (_returnData.NeedsUpdate())
                {
                    _returnData.QueueDataFetch(fqlRequests);
                }
            }
        }

        public void UpdateData(DataRequestGroup fqlRequests)
        {
            // Must follow QueueDataFetch with the same group; if called first, every datum is
            // still Empty and reports no pending update, so nothing happens.
            if (this.getHasHLVData())
            {
                if (_highData.NeedsUpdate())
                {
                    _highData.UpdateData(fqlRequests);
                }
                if (_lowData.NeedsUpdate())
                {
                    _lowData.UpdateData(fqlRequests);
                }
                if (_volumeData.NeedsUpdate())
                {
                    _volumeData.UpdateData(fqlRequests);
                }
            }

            // The mode is checked again here, so a return datum queued in ABS_MODE is not
            // processed if the mode has changed since.
            if (_returnData != null && _returnData.NeedsUpdate() && _priceChart.DataMode == BelreVo.Platform.Application.ICS.General.DataMode.ABS_MODE)
            {
                _returnData.UpdateData(fqlRequests);
            }
        }
    }
}

/*
 * Holds one process-wide set of startup resources. Each resource is produced by an init method and
 * held in an AsynchronousLazy field built in the constructor, and the public getters block on the
 * matching lazy value, with or without a cancellation token. CreateInstance must run before
 * Instance is read. The series XML, labels XML and startup payload lazies are created with
 * initializeImmediately set, FireSecondaryPayloads calls StartInitializationAsync on three others,
 * and the rest get no explicit start call here. Init methods run through InitFunctionWrapper and
 * public getters through GetterFunctionWrapper, which report failures as
 * StaticResourceManagerException. The startup payload is also cached under a lock so that its
 * settings can be written back.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading;
using BelreVo.Interop.DataService;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Loads and caches the static resources needed at startup.
    /// </summary>
    public sealed class StaticResourceManager : IStaticResourceManager
    {
        /// <summary>
        /// Written once by CreateInstance under InitializationLock; volatile so that the unlocked
        /// null checks in CreateInstance and Instance see the published reference.
        /// </summary>
        private static volatile StaticResourceManager _instance;
        private static readonly object InitializationLock = new object();
        private static readonly ILog Log = LogManager.GetLogger(typeof(StaticResourceManager));
        /// <summary>
        /// Section names shared by the two snapshots each XML init step takes.
        /// </summary>
        private const string SeriesInformation = "Series Information";
        private const string LabelsInformation = "Labels Information";
        /// <summary>
        /// Handed to the AnnotationListParser built by InitAnnotationListParser.
        /// </summary>
        private readonly FqlFetcher _fqlFetcher = new FqlFetcher();

        private AnnotationListParser InitAnnotationListParser(IStartupTimer startupTimer)
        {
            // The discarded read goes through the StartupPayload property, so building the
            // annotation parser blocks until the startup payload has been fetched and cached;
            // removing it drops that ordering.
            _ = StartupPayload.ConfigInfo.UseLegacyFetchStrategy;
            using (startupTimer.CreateSnapshotScopeGuard("Annotation Lists"))
            {
                return new AnnotationListParser(_fqlFetcher);
            }
        }

        private readonly AsynchronousLazy<string> _seriesLibraryXml;
        private readonly AsynchronousLazy<FrequencyLimits> _intradayLimits;
        /// <summary>
        /// Filled on the first StartupPayload read and returned to every later caller; the
        /// UserPropertyLabels and AppSettingsJson setters throw while it is still null.
        /// </summary>
        private StartupPayload _cachedStartupPayload;
        /// <summary>
        /// Guards the cache fill, the swap of _startupPayload to null, and the setter writes into
        /// the cached payload.
        /// </summary>
        private readonly object _startupPayloadLockObject = new object();
        /// <summary>
        /// Not readonly because StartupPayload sets it to null once the value is cached, so this
        /// lazy is waited on at most once per successful fill.
        /// </summary>
        private AsynchronousLazy<StartupPayload> _startupPayload;
        private readonly AsynchronousLazy<AnnotationListParser> _annotationListParser;
        private readonly AsynchronousLazy<String> _labelsXmlParser;
        private readonly AsynchronousLazy<ChartTypeDefinitionCollection> _chartTypeBehaviors;
        private readonly AsynchronousLazy<ReadOnlyDictionary<string, RightClickTransformation>> _rightClickTransformations;
        private readonly AsynchronousLazy<CalendarConverter> _calendarConverter;
        private readonly AsynchronousLazy<bool> _userSupportsSuperClientAccess;
        private readonly AsynchronousLazy<BenchmarkMenus> _benchmarkMenus;

        /// <summary>
        /// A bad reply does not fail this step: a failed request, or JSON that TryCreateFromJson
        /// rejects, is logged with the response body and replaced by
        /// FrequencyLimits.OfflineFailback. Only exceptions thrown by the fetch itself reach
        /// InitFunctionWrapper.
        /// </summary>
        private static FrequencyLimits InitializeIntradayLimits(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("Intraday Limits"))
            {
                IResponse response = FetcherWrapper.ThirdPipeWrapper.GetIntradayLimits();
                FrequencyLimits frequencyLimits;
                if (response.RequestSucceeded() &&
                    FrequencyLimits.TryCreateFromJson(response.DataAsString, out frequencyLimits))
                {
                    return frequencyLimits;
                }

                Log.Error(
                    $"Initialization error in creating the Frequency Limit object:{response.DataAsString}");
                return FrequencyLimits.OfflineFailback;
            }
        }

        /// <summary>
        /// Builds the chart type collection from the text of IcsChartTypeBehaviors.json; read or
        /// parse errors surface through InitFunctionWrapper.
        /// </summary>
        private static ChartTypeDefinitionCollection InitializeChartTypeBehaviors(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("ChartTypeDefinitionCollection"))
            {
                return new ChartTypeDefinitionCollection(ConfigFileReader.ReadFile(@"IcsChartTypeBehaviors.json"));
            }
        }

        /// <summary>
        /// Same pattern for IcsEconTransformations.json, producing a read-only dictionary keyed by
        /// string.
        /// </summary>
        private static ReadOnlyDictionary<string, RightClickTransformation> InitializeRightClickTransformations(
            IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("RightClickTransformation Dictionary"))
            {
                ReadOnlyDictionary<string, RightClickTransformation> result =
                    RightClickTransformation.JsonToRightClickTransformationCollection(
                        ConfigFileReader.ReadFile(@"IcsEconTransformations.json"));
                return result;
            }
        }

        #region Initialize Steps

        /// <summary>
        /// Reads ics_series.xml, pre-parses it through IcsSeriesXmlParserFactory with a null state
        /// and a false flag, and returns the raw text. A failure in either step becomes a
        /// StaticResourceManagerException that carries only the original message, not the original
        /// exception.
        /// </summary>
        private static string InitSeriesLibraryXml(IStartupTimer startupTimer)
        {
            try
            {
                // Both snapshots use this one slice id and the Series Information section name, so
                // they are recorded against the same section slice.
                int sliceId = startupTimer.GenerateNewSectionSliceId();

                startupTimer.TakeSnapshot("Series Information: Initializing", SeriesInformation, sliceId);
                string result = ConfigFileReader.ReadFile(@"ics_series.xml");

                startupTimer.TakeSnapshot("Series Information: Fetched information file", SeriesInformation, sliceId);
                IcsSeriesXmlParserFactory.PreParseIcsSeriesXmlParserWithNullState(result, false);

                return result;
            }
            catch (Exception e)
            {
                throw new StaticResourceManagerException($"Unable to parse ics_series.xml file. Reason: {e.Message}");
            }
        }

        /// <summary>
        /// The first read waits, under the lock, until the offbox fetch completes, caches the
        /// result and drops the lazy; later reads return the cache without waiting. Because the
        /// lock is held during the wait, concurrent first readers queue behind the one doing the
        /// fetch.
        /// </summary>
        private StartupPayload StartupPayload
        {
            get
            {
                lock (_startupPayloadLockObject)
                {
                    if (_cachedStartupPayload == null)
                    {
                        _cachedStartupPayload = _startupPayload.WaitAndGetValue();
                        _startupPayload = null;
                    }

                    return _cachedStartupPayload;
                }
            }
        }

        private CalendarConverter InitCalendarConverter(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("Fetching Calendar Converter"))
            {
                return new CalendarConverter();
            }
        }

        /// <summary>
        /// Asks BenchmarkResolutionService for the menus named by the values of
        /// BenchmarkMenus.BenchmarkMenuNames, which are copied into a new list, and builds the
        /// BenchmarkMenus object from that reply.
        /// </summary>
        private BenchmarkMenus InitBenchmarkMenus(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("Benchmark Menus"))
            {
                var logger = new DefaultLoggingService();
                var protocolFactory = new IcsServiceTorvozoProtocolFactory(logger);
                var service = new BenchmarkResolutionService(startupTimer, protocolFactory, logger);
                var menus = BenchmarkMenus.CreateBenchmarkMenus(
                    service.FetchBenchmarkMenus(new List<string>(BenchmarkMenus.BenchmarkMenuNames.Values)));
                return menus;
            }
        }

        /// <summary>
        ///     Loads the Startup Payload from Offbox
        /// </summary>
        private StartupPayload OffboxFetchStartupPayload(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("Startup Payload"))
            {
                var loggingService = new DefaultLoggingService();
                var protocolFactory = new IcsServiceTorvozoProtocolFactory(loggingService);
                var protocol = protocolFactory.CreateProtocol<FetchStartupPayloadResponse>();
                var response = protocol.Execute(new FetchStartupPayload());
                // Any status other than Success raises StaticResourceManagerException with the
                // service message, so PayloadJson is deserialized only for successful replies.
                if (response.Status != IcsServiceStatus.Success)
                {
                    Log.CreateExceptionAndThrow<StaticResourceManagerException>(
                        $"Failed to initialize resource\nReason '{response.Message}'",
                        s => new StaticResourceManagerException(s));
                }
                return JsonConvert.DeserializeObject<StartupPayload>(response.PayloadJson);
            }
        }

        private static bool InitUserSupportsSuperClientAccess(IStartupTimer startupTimer)
        {
            using (startupTimer.CreateSnapshotScopeGuard("Super Client Info"))
            {
                return CaccessUtilities.HasSuperClientAccess();
            }
        }

        /// <summary>
        /// Unlike InitSeriesLibraryXml, this only reads ics_labels.xml and returns its text without
        /// parsing it; failures are wrapped the same way.
        /// </summary>
        private string InitLabelsXmlParser(IStartupTimer startupTimer)
        {
            try
            {
                int sliceId = startupTimer.GenerateNewSectionSliceId();

                startupTimer.TakeSnapshot("Labels Information: Initializing", LabelsInformation, sliceId);
                string labelsXmlFile = ConfigFileReader.ReadFile(@"ics_labels.xml");
                startupTimer.TakeSnapshot("Labels Information: Fetched labels file", LabelsInformation, sliceId);

                return labelsXmlFile;
            }
            catch (Exception e)
            {
                throw new StaticResourceManagerException($"Unable to parse ics_labels.xml file. Reason: {e.Message}");
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        ///     Singleton pattern -> Get the instance of ICS
        /// </summary>
        public static IStaticResourceManager Instance
        {
            get
            {
                // Throws InvalidOperationException until CreateInstance has run; it never creates
                // the instance itself.
                if (_instance == null)
                {
                    Log.CreateExceptionAndThrow<InvalidOperationException>("Must create instance before using it.",
                        (s) => new InvalidOperationException(s));
                }

                return _instance;
            }
        }

        /// <summary>
        /// Double-checked creation: the unlocked check skips the lock once _instance exists, and
        /// the check inside the lock stops two racing callers from both constructing. Calls after
        /// the first return the existing instance and ignore their startupTimer.
        /// </summary>
        public static StaticResourceManager CreateInstance(IStartupTimer startupTimer)
        {
            if (_instance == null)
            {
                lock (InitializationLock)
                {
                    if (_instance == null)
                    {
                        _instance = new StaticResourceManager(startupTimer);
                    }
                }
            }

            return _instance;
        }

        /// <summary>
        /// Builds the lazies and nothing else; each lambda captures startupTimer and routes its
        /// init method through InitFunctionWrapper.
        /// </summary>
        private StaticResourceManager(IStartupTimer startupTimer)
        {
            if (startupTimer == null)
            {
                Log.CreateExceptionAndThrow<ArgumentNullException>(nameof(startupTimer), (s) => new ArgumentNullException(s));
            }
            // These three lazies pass initializeImmediately: true; the remaining seven are created
            // without that flag.
            _seriesLibraryXml = new AsynchronousLazy<string>(() => InitFunctionWrapper(InitSeriesLibraryXml, startupTimer),
                initializeImmediately: true);
            _labelsXmlParser = new AsynchronousLazy<string>(() => InitFunctionWrapper(InitLabelsXmlParser, startupTimer),
                initializeImmediately: true);
            _startupPayload = new AsynchronousLazy<StartupPayload>(() =>InitFunctionWrapper(OffboxFetchStartupPayload, startupTimer),
                initializeImmediately: true);
            _userSupportsSuperClientAccess = new AsynchronousLazy<bool>(() => InitFunctionWrapper(InitUserSupportsSuperClientAccess, startupTimer));
            _annotationListParser = new AsynchronousLazy<AnnotationListParser>(() => InitFunctionWrapper(InitAnnotationListParser, startupTimer));
            _benchmarkMenus = new AsynchronousLazy<BenchmarkMenus>(() => InitFunctionWrapper(InitBenchmarkMenus, startupTimer));
            _calendarConverter = new AsynchronousLazy<CalendarConverter>(() => InitFunctionWrapper(InitCalendarConverter, startupTimer));
            _chartTypeBehaviors = new AsynchronousLazy<ChartTypeDefinitionCollection>(
                () => InitFunctionWrapper(InitializeChartTypeBehaviors,startupTimer));
            _rightClickTransformations = new AsynchronousLazy<ReadOnlyDictionary<string, RightClickTransformation>>(
                () => InitFunctionWrapper(InitializeRightClickTransformations, startupTimer));
            _intradayLimits = new AsynchronousLazy<FrequencyLimits>(()=>InitFunctionWrapper(InitializeIntradayLimits, startupTimer));
        }

        /// <summary>
        /// Calls StartInitializationAsync on the super client check, the annotation list parser and
        /// the benchmark menus, the three lazies this method covers.
        /// </summary>
        public void FireSecondaryPayloads()
        {
            _userSupportsSuperClientAccess.StartInitializationAsync();
            _annotationListParser.StartInitializationAsync();
            _benchmarkMenus.StartInitializationAsync();
        }

        /// <summary>
        /// Runs one init method with the shared timer. On any exception, the message and the
        /// exception go to LogExceptionAndRethrow, whose factory builds a
        /// StaticResourceManagerException with the original exception inside. The default(T) return
        /// gives every path a value and reaches callers only if that helper returns instead of
        /// throwing.
        /// </summary>
        private T InitFunctionWrapper<T>(Func<IStartupTimer, T> initFunction, IStartupTimer timer)
        {
            try
            {
                return initFunction(timer);
            }
            catch (Exception ex)
            {
                Log.LogExceptionAndRethrow<StaticResourceManagerException>(ex.Message, ex, (s, e) => new StaticResourceManagerException(s, e));
                return default(T);
            }
        }

        /// <summary>
        /// Same pattern as InitFunctionWrapper for the public getters, so a failure while waiting
        /// on a lazy or reading the payload is reported as StaticResourceManagerException.
        /// </summary>
        private T GetterFunctionWrapper<T>(Func<T> getterFunc)
        {
            try
            {
                return getterFunc();
            }
            catch (Exception ex)
            {
                Log.LogExceptionAndRethrow<StaticResourceManagerException>(ex.Message, ex, (s, e) => new StaticResourceManagerException(s, e));
                return default(T);
            }
        }
        
        /// <summary>
        /// Waits on the annotation lazy with the caller's token. AnnotationList passes
        /// CancellationToken.None, and each Cancellable method below pairs with a token-free
        /// property or method in the same way.
        /// </summary>
        public AnnotationListParser CancellableAnnotationlist(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _annotationListParser.WaitAndGetValue(token));
        }

        public AnnotationListParser AnnotationList => CancellableAnnotationlist(CancellationToken.None);

        public string CancellableSeriesLibraryXml(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _seriesLibraryXml.WaitAndGetValue(token));
        }

        public string SeriesLibraryXml => CancellableSeriesLibraryXml(CancellationToken.None);

        public FrequencyLimits CancellableIntradayLimits(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _intradayLimits.WaitAndGetValue(token));
        }

        public FrequencyLimits GetIntradayLimits()
        {
            return CancellableIntradayLimits(CancellationToken.None); 
        }

        public ChartTypeDefinitionCollection CancellableChartTypeBehaviors(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _chartTypeBehaviors.WaitAndGetValue(token));
        }

        public ChartTypeDefinitionCollection ChartTypeBehaviors => CancellableChartTypeBehaviors(CancellationToken.None);

        public ReadOnlyDictionary<string, RightClickTransformation> CancellableRightClickTransformations(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _rightClickTransformations.WaitAndGetValue(token));
        }

        public ReadOnlyDictionary<string, RightClickTransformation> RightClickTransformations => CancellableRightClickTransformations(CancellationToken.None);

        public CalendarConverter CancellableCalendarConverter(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _calendarConverter.WaitAndGetValue(token));
        }

        public CalendarConverter CalendarConverter => CancellableCalendarConverter(CancellationToken.None);

        /// <summary>
        /// Has no token variant: it reads through StartupPayload, so the first call waits without
        /// cancellation for the payload fetch.
        /// </summary>
        public ConfigurationInfo ConfigInfo => GetterFunctionWrapper(() => StartupPayload.ConfigInfo);

        public bool CancellableUserSupportsSuperClientAccess(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _userSupportsSuperClientAccess.WaitAndGetValue(token));
        }

        public bool UserSupportsSuperClientAccess => CancellableUserSupportsSuperClientAccess(CancellationToken.None);

        /// <summary>
        /// Gets or sets the user property labels held in the startup payload
        /// </summary>
        public string UserPropertyLabels
        {
            get
            {
                return GetterFunctionWrapper(() => StartupPayload.UserPropertyLabels);
            }
            set
            {
                // The null check runs outside the lock and only tests whether an earlier read
                // filled the cache, so a write never starts or waits on the fetch. Writing into
                // the cached object means later reads of this property return the new value.
                if (_cachedStartupPayload == null)
                {
                    Log.CreateExceptionAndThrow<InvalidOperationException>("Cannot write to User Property Labels before initialization",
                        (s) => new InvalidOperationException(s));
                }

                lock (_startupPayloadLockObject)
                {
                    StartupPayload.UserPropertyLabels = value;
                }
            }
        }

        /// <summary>
        /// Returns the raw ics_labels.xml text from InitLabelsXmlParser; LabelsXml is the
        /// token-free form.
        /// </summary>
        public string CancellableLabelXmlParser(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _labelsXmlParser.WaitAndGetValue(token));
        }

        public string LabelsXml => CancellableLabelXmlParser(CancellationToken.None);

        public string AppSettingsJson
        {
            get
            {
                return GetterFunctionWrapper(() => StartupPayload.ApplicationSettings);
            }
            set
            {
                // Same rule as UserPropertyLabels: an earlier read of ConfigInfo,
                // UserPropertyLabels, AppSettingsJson or the annotation list must have filled the
                // cache, otherwise this throws InvalidOperationException.
                if (_cachedStartupPayload == null)
                {
                    Log.CreateExceptionAndThrow<InvalidOperationException>("Cannot write to Application Settings before initialization",
                        (s) => new InvalidOperationException(s));
                }

                lock (_startupPayloadLockObject)
                {
                    StartupPayload.ApplicationSettings = value;
                }
            }
        }

        public BenchmarkMenus CancellableBenchmarkMenus(CancellationToken token)
        {
            return GetterFunctionWrapper(() => _benchmarkMenus.WaitAndGetValue(token));
        }

        public BenchmarkMenus BenchmarkMenus => CancellableBenchmarkMenus(CancellationToken.None);

        #endregion
    }
}

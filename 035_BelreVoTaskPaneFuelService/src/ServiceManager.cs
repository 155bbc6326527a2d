/*
 * Acts as the static gateway to the fuel services. Typed wrapper methods hand work to per-service
 * classes, while ServiceRequest serializes arguments to JSON and passes them through
 * ProcessServiceRequest. That path builds a router on first use from server-supplied service
 * information, then serves results from a shared cache or from the router. Until
 * InitializeProtocol obtains service information and a router, requests return an empty string.
 * The router, cache, CurrentServiceInfo and warning message list are process-wide state, each
 * guarded by its own lock object, and Reset rebuilds the router and empties the cache.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.FuelService.Services;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService
{
    public static class ServiceManager
    {
        /// <summary>
        /// Holds flags taken from the server; ErrorUploadBehavior is assigned by InitializeProtocol
        /// from ServiceInfo.ErrorUpload after every successful information fetch.
        /// </summary>
        public static class ServerFlags
        {
            /// <summary>
            /// Numeric values are Default 0, AlwaysUpload 1 and NeverUpload 2. SendErrors and
            /// DoNotSendErrors are aliases with the same values, so a server value of 1 equals both
            /// AlwaysUpload and SendErrors.
            /// </summary>
            public enum ErrorUpload
            {
                Default,
                AlwaysUpload,
                NeverUpload,
                SendErrors = AlwaysUpload,
                DoNotSendErrors = NeverUpload
            }

            public static ErrorUpload ErrorUploadBehavior;
        }
        /// <summary>
        /// Stays null until InitializeProtocol gets non-empty service information; if parsing that
        /// text fails, it becomes a default ServiceInfo rather than null. The
        /// ServiceInfoInitialized add accessor branches on whether this is still null.
        /// </summary>
        public static ServiceInfo CurrentServiceInfo { get; private set; }

        public static int DefaultExpiry = 1;

        /// <summary>
        /// Substrings that make LogException log an exception as a warning instead of an error.
        /// Messages from the server are appended each time initialization succeeds, so the list
        /// only grows.
        /// </summary>
        private static List<string> ServiceWarningMessages = new List<string>
        {
            "FENDEMEX was disconnected",
            "Logon failed (possibly due to user cancel)",
            "The remote procedure call failed. (Exception from HRESULT: 0x800706BE)",
            "The online system was unable to run the application FuelServiceRun"
        };
        /// <summary>
        /// Supplies the per-key lock object and disposable used by ProcessServiceRequest for each
        /// service name and input pair.
        /// </summary>
        private static CountingMutex _countingMutex = new CountingMutex();
        private class OfficeAppInfo
        {
            public string Name { get; set; }
            public string Version { get; set; }
        }

        private static OfficeAppInfo _officeAppInfo = new OfficeAppInfo();

        /// <summary>
        /// Every read, write, remove and clear of this cache in this class happens inside
        /// CacheLock, separately from the per-key request locks.
        /// </summary>
        private static readonly Cache ServiceDataCache = new Cache();
        private static readonly object CacheLock = new object();
        private static readonly object OfficeAppInfoLock = new object();
        /// <summary>
        /// Serializes InitializeProtocol, so only one thread fetches service information and builds
        /// the router while others wait.
        /// </summary>
        private static readonly object InitializeProtocolLock = new object();


        /// <summary>
        /// Null means no usable router yet, either because initialization has not run or because it
        /// failed; ProcessServiceRequest returns an empty string in that case.
        /// </summary>
        private static ServiceRouter FuelServiceRouter { get; set; }
        /// <summary>
        /// Starts as a no-op delegate so InitializeProtocol can invoke it without a null check,
        /// even when nobody subscribed.
        /// </summary>
        private static EventHandler _serviceInfoInitializedImpl = (o, e) => { };

        /// <summary>
        /// Both values are written inside the same lock the two getters take.
        /// </summary>
        public static void SetOfficeAppInfo(string officeAppName, string officeAppVersion)
        {
            lock (OfficeAppInfoLock)
            {
                _officeAppInfo.Name = officeAppName;
                _officeAppInfo.Version = officeAppVersion;
            }
        }

        public static string OfficeAppName
        {
            get
            {
                lock (OfficeAppInfoLock)
                {
                    return _officeAppInfo?.Name;
                }
            }
        }

        public static string OfficeAppVersion
        {
            get
            {
                lock (OfficeAppInfoLock)
                {
                    return _officeAppInfo?.Version;
                }
            }
        }

        /// <summary>
        /// A handler added before service information exists is stored and later run by
        /// InitializeProtocol, including again on each successful reinitialization. A handler added
        /// afterwards is not stored at all: it is invoked at once on the subscriber's thread, with
        /// CurrentServiceInfo as sender.
        /// </summary>
        public static event EventHandler ServiceInfoInitialized
        {
            add
            {
                if (CurrentServiceInfo == null) _serviceInfoInitializedImpl += value;
                else value(CurrentServiceInfo, EventArgs.Empty);
            }
            remove
            {
                _serviceInfoInitializedImpl -= value;
            }
        }

        /// <summary>
        /// The router is cleared first so InitializeProtocol really refetches service information
        /// instead of returning early. The cache is emptied only after that, dropping results
        /// obtained under the old router. If initialization fails, requests return empty strings
        /// until a later request succeeds in initializing.
        /// </summary>
        public static void Reset()
        {
            FuelServiceRouter = null;
            InitializeProtocol();

            lock (CacheLock)
            {
                ServiceDataCache.Clear();
            }
        }

        /// <summary>
        /// The result is the raw Result string from the router or the cache. With clearCacheEntry,
        /// the entry for this name and exact JSON input is removed first, which forces a fresh call
        /// unless another thread refills it in between.
        /// </summary>
        public static string ServiceRequest(string serviceName, ServiceArgsBase args,
            bool clearCacheEntry = false, Action<string> progressCallbackAction = null)
        {
            string input = args.ToJson();
            FuelServiceLogger.Debug(
                $"Service request: name={serviceName} input={Summary(input)}");
            if (clearCacheEntry)
            {
                lock (CacheLock)
                {
                    ServiceDataCache.Remove(serviceName, input);
                }
            }
            return ProcessServiceRequest(serviceName, input, progressCallbackAction);
        }


        /// <summary>
        /// Sends initialize_service with ServiceArgsBase(1) through the normal request path,
        /// including caching; the returned text is discarded.
        /// </summary>
        public static void InitializeService()
        {
            ServiceArgsBase initializeArgs = new ServiceArgsBase(1);
            ServiceRequest("initialize_service", initializeArgs);
        }

        public static void ChangeFavorite(ChangeFavoriteListArgs args)
        {
            ChangeFavoriteService.ChangeFavorite(args);
        }

        public static Formula GetFormula(FormulaServiceArgs args)
        {
            return FormulaService.GetFormula(args);
        }

        public static FormulaListResults GetFormulaList(FormulaListServiceArgs args)
        {
            return FormulaListService.GetFormulaList(args);
        }

        public static InsertTabInfo GetInsertTabInfo(InsertTabInfoService.InsertTabInfoArgsBase infoArgs, bool forceRefresh = false)
        {
            return InsertTabInfoService.GetInsertTabInfo(infoArgs, forceRefresh);
        }

        public static ParsedFormula ParseFormula(FormulaToParse formulaToParse)
        {
            return FormulaParseService.ParseFormula(formulaToParse);
        }

        public static FormulaListResults GetWrapperFormulaList(WrapperFormulaListServiceArgs args)
        {
            return WrapperFormulaListService.GetWrapperFormulaList(args);
        }

        public static DetailServiceData GetDetailServiceData(DetailServiceArgs args)
        {
            return DetailService.DetailTabMaster(args);
        }

        public static DetailServiceData GetCydadexDetailServiceData(CydadexDetailServiceArgs args)
        {
            return CydadexDetailService.GetAuditDataFromDetailService(args);
        }

        public static CompanyInfo GetCompanyInfo(CompanyInfoServiceArgs args)
        {
            return CompanyInfoService.GetCompanyInfo(args);
        }

        public static ArgRefreshInfo GetArgRefreshInfo(ArgRefreshArgs args)
        {
            return ArgRefreshService.FormulaArgRefresh(args);
        }

        public static ChartInfo GetChartInfo(ChartServiceArgs args)
        {
            return ChartService.GetChartInfo(args);
        }

        public static bool ValidateFqlCodes(FqlCodeValidationServiceArgs args, ref List<bool> results, ref Dictionary<string, Formula> formulas)
        {
            return FqlCodeValidationService.ValidateFqlCodes(args, ref results, ref formulas);
        }

        public static void SaveSettings(SaveSettingsServiceArgs args)
        {
            SaveSettingsService.SaveSettings(args);
        }

        public static Dictionary<string, string> LoadSettings(LoadSettingsServiceArgs args)
        {
            return LoadSettingsService.LoadSettings(args);
        }

        /// <summary>
        /// The filename is uppercased, every "INDEX:" is removed, and ".OFDB" is appended when
        /// missing. Example: "index:Growth" becomes "GROWTH.OFDB", which then replaces "[filename]"
        /// in the launch URL.
        /// </summary>
        public static void LaunchQuickPortfolio(string quickPortfolioSyvarel, string filename)
        {
            var uppercasedFilename = filename.ToUpper().Replace("INDEX:", "");
            if (!uppercasedFilename.EndsWith(".OFDB"))
            {
                uppercasedFilename += ".OFDB";
            }

            Syvarel(quickPortfolioSyvarel.Replace("[filename]", uppercasedFilename));
        }

        public static bool IsValidIdentifierFormula(string formula, string symbol)
        {
            return ValidateIdentifierService.IsValidIdentifierFormula(formula, symbol);
        }

        public static bool IsValidIdentifier(string symbol)
        {
            return ValidateIdentifierService.IsValidIdentifier(symbol);
        }

        public static string GetIdentifierType(string symbol)
        {
            return ValidateIdentifierService.GetIdentifierType(symbol);
        }

        public static SaveFormulaInfoResult SaveFormulaInfo(SaveFormulaInfoServiceArgs args)
        {
            return SaveFormulaInfoService.SaveFormulaInfo(args);
        }

        public static SaveFormulaResult SaveFormula(SaveFormulaServiceArgs args)
        {
            return SaveFormulaService.SaveFormula(args);
        }

        public static DeleteFormulasResult DeleteFormulas(DeleteFormulasServiceArgs args)
        {
            return DeleteFormulasService.DeleteFormulas(args);
        }

        public static NamedEntityResponse NamedEntityRecognition(NamedEntityRecognitionServiceArgs args)
        {
            return NamedEntityRecognitionService.PerformNamedEntityRecognition(args);
        }

        public static OutlookMainTabInfo GetOutlookMainTabInfo()
        {
            return OutlookMainTabInfoService.GetOutlookMainTabInfo();
        }

        public static OutlookStandardPanelInfo GetOutlookStandardPanelInfo()
        {
            return OutlookStandardPanelInfoService.GetOutlookStandardPanelInfo();
        }

        public static SecurityInfoResponse GetSecurityInfo(SecurityInfoServiceArgs args)
        {
            return SecurityInfoService.GetSecurityInfo(args);
        }

        public static HtmlReportInfoResponse GetHtmlReportInfo(HtmlReportInfoServiceArgs args)
        {
            return HtmlReportInfoService.FetchHtmlReportInfo(args);
        }

        public static ChronosSyncData GetChronosSyncData(ChronosSyncDataArgs args)
        {
            return ChronosSyncDataService.GetChronosSyncData(args);
        }

        /// <summary>
        /// An empty URL is only logged as an error and nothing is launched. Other failures are
        /// rethrown as ServiceException carrying the URL.
        /// </summary>
        public static void Syvarel(string url)
        {
            if (String.IsNullOrEmpty(url))
            {
                FuelServiceLogger.Error("Null or empty SYVAREL URL");
                return;
            }
            try
            {
                // Foreground window permission is granted only from a 64-bit process, just before
                // starting the external program.
                if (Environment.Is64BitProcess)
                {
                    Utilities.AllowSetForegroundWindow();
                }

                // The Setup/EnableWorkstation64Bit registry flag, defaulting to false, chooses
                // between the 64-bit and 32-bit executable in the program directory.
                string syvarelExe = RegistryHelper.GetRegistryBoolSetting("Setup",
                    "EnableWorkstation64Bit",
                    false)
                    ? "SYVAREL_X64.EXE"
                    : "SYVAREL.EXE";

                // The URL is passed as the whole command-line argument string of the new process.
                Process.Start(Path.Combine(FileLocations.ProgramDir, syvarelExe), url);
            }
            catch (Exception e)
            {
                throw new ServiceException($"Syvarel error: message={e.Message} url={url}", e);
            }
        }

        /// <summary>
        /// Fetches service information, builds the router, merges warning messages, sets the error
        /// upload flag and raises ServiceInfoInitialized. Any exception is logged and swallowed,
        /// leaving FuelServiceRouter null so callers fall back to empty results.
        /// </summary>
        private static void InitializeProtocol()
        {
            try
            {
                lock (InitializeProtocolLock)
                {
                    // Checked inside the lock so threads that waited on an initialization in
                    // progress return without fetching again.
                    if (FuelServiceRouter != null) return;

                    FuelServiceLogger.Info("Initializing service protocol");
                    var dataDirectService = new DataDirectService("FuelSecure", 120, 50);
                    var infoResult = dataDirectService.Invoke("get_service_information", new ServiceArgsBase(1).ToJson());
                    var infoText = infoResult.Result;

                    // With no information text, CurrentServiceInfo and the router are left as they
                    // were, and the next request retries the whole fetch.
                    if (String.IsNullOrEmpty(infoText))
                    {
                        FuelServiceLogger.Error("Unable to determine protocol");
                        return;
                    }

                    try
                    {
                        // A parse failure still builds a router, from a default ServiceInfo.
                        CurrentServiceInfo = IntDecimalJsonConvert.DeserializeObject<ServiceInfo>(infoText);
                    }
                    catch (Exception e)
                    {
                        FuelServiceLogger.Error("Error deserializing ServiceInfo", e);
                        CurrentServiceInfo = new ServiceInfo();
                    }

                    FuelServiceRouter = ServiceRouterFactory.GetServiceRouter(CurrentServiceInfo);
                    if (CurrentServiceInfo.ServiceWarningMessages != null)
                    {
                        ServiceWarningMessages.AddRange(CurrentServiceInfo.ServiceWarningMessages);
                    }
                    ServerFlags.ErrorUploadBehavior = ConvertToEnum(CurrentServiceInfo.ErrorUpload);

                    // Stored subscribers run while InitializeProtocolLock is held, before any
                    // waiting thread can proceed.
                    _serviceInfoInitializedImpl(CurrentServiceInfo, EventArgs.Empty);
                }
            }
            catch (Exception e)
            {
                FuelServiceLogger.Error(e.Message);
            }
        }

        /// <summary>
        /// Unknown server values fall back to Default. Example: 2 becomes NeverUpload, while 7 or
        /// -1 become Default.
        /// </summary>
        private static ServerFlags.ErrorUpload ConvertToEnum(int valueFromOnline)
        {
            return Enum.IsDefined(typeof(ServerFlags.ErrorUpload), valueFromOnline)
                ? (ServerFlags.ErrorUpload)valueFromOnline
                : ServerFlags.ErrorUpload.Default;
        }

        /// <summary>
        /// Initialization is attempted on every call; it costs only a lock and a null check once
        /// the router exists.
        /// </summary>
        private static string ProcessServiceRequest(string service, string input, Action<string> progressCallbackAction)
        {
            InitializeProtocol();
            if (FuelServiceRouter == null)
            {
                return String.Empty;
            }

            string output;
            // The key joins the service name and JSON input with "+", so identical requests share
            // one lock object while different requests can run concurrently.
            string inputObject = service + "+" + input;
            var lockObject = _countingMutex.GetLockObject(inputObject);
            using (IDisposable cleaner = _countingMutex.GetCleaner(inputObject))
            {
                lock (lockObject)
                {
                    bool cached;
                    // The cache is read only after the per-key lock is taken. A request that
                    // waited behind an identical one can therefore pick up the result that request
                    // just cached.
                    lock (CacheLock)
                    {
                        cached = ServiceDataCache.Read(service, input, out output);
                    }

                    if (!cached)
                    {
                        var spawn = new Stopwatch();
                        spawn.Reset();
                        spawn.Start();

                        // An exception from the router propagates to the caller after the using
                        // block disposes the cleaner and both locks are released; nothing is
                        // cached in that case.
                        var result = FuelServiceRouter.Invoke(service, input, progressCallbackAction);

                        spawn.Stop();

                        if (FuelServiceRouter.ShouldLogTiming(service))
                        {
                            LogServiceTiming(service, spawn.Elapsed.TotalSeconds);
                        }

                        // Results are cached only when the router gives the service a positive
                        // expiry; with 0 or less, every call reaches the router.
                        var expiryHours = FuelServiceRouter.ExpiryHours(service);
                        if (expiryHours > 0)
                        {
                            lock (CacheLock)
                            {
                                ServiceDataCache.Write(service, input, result.Result, expiryHours);
                            }
                        }

                        output = result.Result;
                    }
                }
            }

            return output;
        }

        /// <summary>
        /// Keeps log lines short. A 100-character message becomes its first 60 characters plus
        /// "...", 63 in all, while messages of 60 characters or fewer are returned unchanged.
        /// </summary>
        public static string Summary(string message)
        {
            if (message.Length <= 60)
            {
                return message;
            }

            return message.Substring(0, 60) + "...";
        }

        public static void LogServiceTiming(string requestType, double timeInSeconds)
        {
            FuelServiceLogger.LogSidebarTimingEvent($"Sidebar.ServiceRequest.{requestType}", (float)timeInSeconds);
        }

        /// <summary>
        /// Calls to this method are removed at compile time unless DEBUG_MAIN_THREAD_SERVICE_CALLS
        /// is defined; when present, it warns about calls made on an STA thread.
        /// </summary>
        [Conditional("DEBUG_MAIN_THREAD_SERVICE_CALLS")]
        private static void CheckMainThread(string id)
        {
            var currentApartmentState = Thread.CurrentThread.GetApartmentState();
            if (currentApartmentState == ApartmentState.STA)
                FuelServiceLogger.Warn("Service " + id + " called on STA thread.");
        }

        /// <summary>
        /// Any exception whose message contains one of the ServiceWarningMessages substrings is
        /// logged as a warning. All others, including exceptions with an empty message, are logged
        /// as errors.
        /// </summary>
        internal static void LogException(Exception ex)
        {
            var isError = true;
            if (ServiceWarningMessages != null)
            {
                string exceptionMessage = ex.Message;
                foreach (var s in ServiceWarningMessages)
                {
                    if (!String.IsNullOrEmpty(exceptionMessage) &&
                        exceptionMessage.Contains(s))
                    {
                        isError = false;
                        break;
                    }
                }
            }

            if (isError)
            {
                FuelServiceLogger.Error(ex);
            }
            else
            {
                FuelServiceLogger.Warn(ex);
            }

        }
    }
}

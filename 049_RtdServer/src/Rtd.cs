/*
 * Excel real-time-data server. Excel calls ServerStart, then ConnectData for each formula,
 * RefreshData after each UpdateNotify, Heartbeat periodically, and DisconnectData and
 * ServerTerminate at the end. Topics live in RtdServer; their changes arrive through
 * TopicUpdatedHandler and collect in UpdateList, and the first pending change posts UpdateNotify
 * on the captured synchronization context. A pause flag, toggled by a command, holds notifications
 * back while changes keep accumulating, and resuming flushes them. TransformValue turns topic
 * values into cell contents, while pause state and connection status drive the toggle button's
 * label and icon.
 */
using System.Threading;

namespace RtdServer
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using BelreVo.Interop.CoiDirector;
    using BelreVo.Interop.EvdaRex;
    using BelreVo.Utilities.Atlas;
    using Microsoft.Office.Interop.Excel;
    using global::RtdServer.DataFeed;
    using global::RtdServer.Fql;
    using global::RtdServer.TopicFactory;
    using IRtdServer = Microsoft.Office.Interop.Excel.IRtdServer;
    using Log = BelreVo.Utilities.Atlas.Log;

    [Guid("DB2B4C54-7DE6-4228-B204-964850879935")]
    [ComVisible(true)]
    public class Rtd : IRtdServer, ICoiComponent
    {
        /// <summary>
        /// Backing field for CoiDirectorInternal; null until first read or assignment.
        /// </summary>
        private ICoiDirectorInternal _coiDirectorInternalPtr;

        /// <summary>
        /// On first read the director is created by ProgID through COM late binding and cached; a
        /// value assigned through the setter replaces it.
        /// </summary>
        public ICoiDirectorInternal CoiDirectorInternal
        {
            get { return _coiDirectorInternalPtr ?? (_coiDirectorInternalPtr = (ICoiDirectorInternal)Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector")); }
            set
            {
                try
                {
                    _coiDirectorInternalPtr = value;
                }
                catch (Exception ex)
                {
                    Log.Error("Exception while setting CoiDirectorInternalPtr in RtdServer", ex);
                }
            }
        }

        /// <summary>
        /// Callback Excel passes to ServerStart; calling UpdateNotify on it asks Excel to call
        /// RefreshData.
        /// </summary>
        private IRTDUpdateEvent _notifyExcelCallback;
        private RtdServer _server;
        /// <summary>
        /// Pending changes keyed by topic id, drained by RefreshData.
        /// </summary>
        private readonly UpdateList _updateTopicList = new UpdateList();

        /// <summary>
        /// Set in ServerStart only when the home exchange feature is active; otherwise null is
        /// passed to the suffix helper.
        /// </summary>
        private string _exchangeSuffix;
        /// <summary>
        /// Captured in the constructor; every Excel notification and button update is posted here,
        /// so it runs on the constructing thread.
        /// </summary>
        private SynchronizationContext _context;
        /// <summary>
        /// While true, NotifyExcelForUpdates does nothing and changes stay queued.
        /// </summary>
        private bool _paused;
        private Constants.ConnectionStatus _connectionStatus;

        private readonly string _appName;
        private readonly string _appVersion;

        /// <summary>
        /// Counts constructions for the whole process; a count above one is only logged.
        /// </summary>
        private static int _instanceCount;

        /// <summary>
        /// The synchronization context is captured first, so later posts return to this thread.
        /// Reading CoiDirectorInternal here creates the director if none has been assigned.
        /// </summary>
        public Rtd()
        {
            _instanceCount++;

            if (_instanceCount != 1)
            {
                Log.Error("More than one instance of Clive RTD server detected");
            }

            _context = GetSynchronizationContext();

            _appName = ((ICoiContext)CoiDirectorInternal.Context).AppName;
            _appVersion = ((ICoiContext)CoiDirectorInternal.Context).AppVersion;

            UsageLogger.CoiDirectorInternal = CoiDirectorInternal;

            MainThread.InitializeIfNotReady();
        }

        /// <summary>
        /// Handles the pause toggle action and ignores other action ids. After the flag flips, the
        /// button is refreshed. On resume, queued changes trigger one notification, because
        /// TopicUpdatedHandler notifies only when the queue first becomes non-empty, and that
        /// notice was dropped while paused.
        /// </summary>
        public void ProcessCommand(ICoiEvent coiEvent)
        {
            try
            {
                if (CoiDirectorInternal == null)
                {
                    Log.Error("CoiDirectorInternalPtr not set. Play/Pause FDSLIVE button will not function correctly");
                    return;
                }

                if (coiEvent.ActionID == "RtdServer.TogglePause")
                {
                    _paused = !_paused;
                    UpdateButtons();

                    if (!_paused && _updateTopicList.Count() != 0)
                    {
                        NotifyExcelForUpdates();
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Error("Unable to process command: " + coiEvent.ActionID, ex);
            }
        }

        /// <summary>
        /// Called by Excel for each new formula instance. The arguments are checked and
        /// upper-cased, the exchange suffix is appended to the ticker, and the topic's current
        /// value is converted for the cell. Format errors and bad arguments are logged as warnings
        /// and other exceptions as errors; every failure returns Constants.NaValue to the cell.
        /// </summary>
        public object ConnectData(int topicId, ref Array argStrings, ref bool getNewValues)
        {
            try
            {
                var tupple = ValidateAndGetParams(argStrings);

                var ticker = tupple.Item1;
                var formula = tupple.Item2;

                var fieldCheck = FormulaParser.ParseFormula(formula);

                UsageLogger.LogFormulaUsage(fieldCheck?.Item1);

                // While paused, the topic is queued as waiting for data so it is reported on
                // resume, and getNewValues keeps the value Excel passed in.
                if (_paused)
                {
                    _updateTopicList.AddTopic(topicId, new TopicValue<object>(TopicErrorType.WaitingForData));
                }
                else
                {
                    // Tells Excel to use the value returned from this call straight away.
                    getNewValues = true;
                }

                ticker = HomeExchangeSettingHelper.AppendExchangeSuffixToTicker(ticker, _exchangeSuffix);

                Log.Debug("Creating topic: Ticker = " + ticker + ", Formula = " + fieldCheck.Item1 + ", Original ticker = " + tupple.Item1);

                return TransformValue(_server.CreateTopic(topicId, ticker, formula));
            }
            catch (FormatException ex)
            {
                Log.Warn(string.Format("Could not create {0} because it is improperly formatted.", FormulaArgumentsToFormulaString(argStrings)), ex);
            }
            catch (ArgumentException ex)
            {
                Log.Warn(string.Format("Could not create {0} because a bad argument was supplied.", FormulaArgumentsToFormulaString(argStrings)), ex);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format("Could not create {0}.", FormulaArgumentsToFormulaString(argStrings)), ex);
            }

            return Constants.NaValue;
        }

        /// <summary>
        /// Unsubscribes the topic and drops any queued change for it, so RefreshData does not
        /// report an id that Excel has released.
        /// </summary>
        public void DisconnectData(int topicIdArg)
        {
            try
            {
                _server.RemoveTopic(topicIdArg);
                _updateTopicList.RemoveTopic(topicIdArg);
            }
            catch (Exception ex)
            {
                Log.Error("Exception in DisconnectData()", ex);
            }
        }

        /// <summary>
        /// Excel calls this periodically, and returning 1 reports the server as alive. It also
        /// gives FQL topics a chance to refresh, and it re-posts UpdateNotify when changes are
        /// pending while not paused.
        /// </summary>
        public int Heartbeat()
        {
            try
            {
                _server.RefreshFqlTopicsIfRequired();

                if (_updateTopicList.Count() != 0 && !_paused)
                {
                    Log.Warn("Heartbeat was called even though there are topics in the update list and the server is not paused");

                    NotifyExcelForUpdates();
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception in HeartBeat()", ex);
            }

            return 1;
        }

        /// <summary>
        /// Drains the queue into a 2 x n array, with topic ids in row 0 and converted values in row
        /// 1; topicCount is n. For example, pending ids 4 and 9 give a 2 x 2 array and topicCount
        /// 2. On an exception it reports 0 topics and returns null.
        /// </summary>
        public Array RefreshData(ref int topicCount)
        {
            try
            {
                _server.RefreshFqlTopicsIfRequired();
                var updates = _updateTopicList.GetUpdates(TransformValue);
                topicCount = updates.GetLength(1);
                return updates;
            }
            catch (Exception ex)
            {
                Log.Error("Exception in RefreshData()", ex);
                topicCount = 0;
                return null;
            }
        }

        /// <summary>
        /// Returns 1 on success. It returns -1 when the critical directory is confirmed
        /// inaccessible, when the feature check fails, or when any step throws. Handlers are
        /// attached before the data feed connects, so status changes raised by Connect already
        /// reach UpdateButtons.
        /// </summary>
        public int ServerStart(IRTDUpdateEvent callbackObject)
        {
            try
            {
                bool critDirAccessible;

                // If the check itself cannot be made (TryGet returns false), start-up continues;
                // only a confirmed inaccessible directory stops it.
                if (PrometheusLib.TryGetCriticalDirAccessibility(out critDirAccessible) && !critDirAccessible)
                {
                    return -1;
                }

                if (!AtlasProductValidity.IsAtlasFeatureActive("Fdslive"))
                {
                    Log.Usage("Fdslive", new Dictionary<string, string>
                    {
                        { "APP", "Microsoft Excel" },
                        { "Error", "Fdslive basic Caccess check failed" }
                    });

                    return -1;
                }

                using (new LoggingTimer("FDSLIVE RtdServer Started"))
                {
                    _server = new RtdServer(ConstructFqlHelper());

                    _server.TopicUpdated += TopicUpdatedHandler;
                    _server.ConnectionStatusChanged += ConnectionStatusChangedHandler;

                    _server.ConnectToDatafeed();

                    _notifyExcelCallback = callbackObject;

                    if (AtlasProductValidity.IsAtlasFeatureActive("FdsliveHomeExchange"))
                    {
                        _exchangeSuffix = HomeExchangeSettingHelper.GetHomeExchangeSetting();
                    }

                    // Adds entries to, or overwrites entries in, Constants.FieldMap; errors are
                    // logged and start-up still returns 1.
                    UpdateCodesFromXml();

                    Log.Usage("CoiEvent", new Dictionary<string, string>
                    {
                        { "APP", "Microsoft Excel" },
                        { "ActionID", "Clive.ServerStart" }
                    });

                    return 1;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception in ServerStart()", ex);
                return -1;
            }
        }

        /// <summary>
        /// Disposing the server unsubscribes every topic. The handlers are then detached and queued
        /// changes cleared, so nothing stale is reported if Excel starts the server again.
        /// </summary>
        public void ServerTerminate()
        {
            try
            {
                using (new LoggingTimer("FDSLIVE RtdServer Terminated"))
                using (new UsageLoggingTimer("ServerTerminate", _appName, _appVersion, "CoiMetric"))
                {
                    _server.Dispose();

                    _server.TopicUpdated -= TopicUpdatedHandler;
                    _server.ConnectionStatusChanged -= ConnectionStatusChangedHandler;

                    _server = null;
                    _updateTopicList.Clear();
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception in ServerTerminate()", ex);
            }
        }

        /// <summary>
        /// Runs on whichever thread raised the topic change. Only the change that makes the queue
        /// non-empty posts UpdateNotify; later ones add or overwrite entries until RefreshData
        /// drains the queue, so a burst of changes costs one notification.
        /// </summary>
        private void TopicUpdatedHandler(object sender, TopicValueChangedEventArgs eventArgs)
        {
            var result = _updateTopicList.AddTopic(eventArgs.TopicId, eventArgs.Value);
            if (result == UpdateList.AddTopicResult.FirstUpdate)
            {
                NotifyExcelForUpdates();
            }
        }

        private void ConnectionStatusChangedHandler(object sender, ConnectionStatusChangedEventArgs args)
        {
            _connectionStatus = args.Status;
            UpdateButtons();
        }

        /// <summary>
        /// Rebuilds the worksheet formula text for log messages, with each argument quoted and the
        /// arguments separated by commas; for example, A and B become ("A","B") after the function
        /// name.
        /// </summary>
        private static string FormulaArgumentsToFormulaString(Array args)
        {
            return string.Format("=FDSLIVE({0})", string.Join(",", args.OfType<object>().Select(arg => string.Format("\"{0}\"", arg))));
        }

        /// <summary>
        /// Requires exactly two elements in dimension 0. Both are cast to string, trimmed and
        /// upper-cased with the invariant culture, and returned as (ticker, formula); a non-string
        /// element fails the cast and is caught by ConnectData.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "We already validated that it has only 2 arguments")]
        private static Tuple<string, string> ValidateAndGetParams(Array argStrings)
        {
            if (argStrings.GetLength(0) != 2)
            {
                throw new ArgumentException("Exactly 2 arguments are required to =FDSLIVE, ticker and formula.");
            }

            var ticker = ((string)argStrings.GetValue(0)).Trim();
            var formula = ((string)argStrings.GetValue(1)).Trim();

            var origTicker = ticker.ToUpperInvariant();
            formula = formula.ToUpperInvariant();

            return Tuple.Create(origTicker, formula);
        }

        /// <summary>
        /// Picks the pipe helper for standalone office users or when the registry flag (read with
        /// fqlOnAio, which is true) is set; its interval and batch size come from the registry,
        /// with 2000 and 1000000 passed as defaults. In every other case the other helper is used.
        /// </summary>
        private static IFqlHelper ConstructFqlHelper()
        {
            var fqlOnAio = true;

            if ((StandaloneUtilities.IsStandaloneOfficeUser() || RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "EnableClive3rdPipeFql", fqlOnAio)))
            {
                Log.Info(string.Format("Creating a 3rd pipe FQL helper for FDSLIVE"));
                var fqlIntervalTime = RegistryHelper.GetRegistryIntSetting("OfficeIntegration", "CliveFqlIntervalTime", 2000);
                var fqlBatchSize = RegistryHelper.GetRegistryIntSetting("OfficeIntegration", "CliveFqlBatchSize", 1000000);

                return new PipeFqlHelper(fqlIntervalTime, fqlBatchSize);
            }

            Log.Info(string.Format("Creating an FENDEMEX FQL helper for FDSLIVE"));
            return new FendemexFqlHelper();
        }

        /// <summary>
        /// Data is passed through unchanged. NotEntitled becomes a #-wrapped message,
        /// WaitingForData becomes "-", and any other error becomes Constants.NaValue.
        /// </summary>
        private static object TransformValue(ITopicValue value)
        {
            if (value.HasData)
            {
                return value.Data;
            }

            switch (value.Error)
            {
                case TopicErrorType.NotEntitled:
                    return FormatErrorString(Resources.NotEntitled);
                case TopicErrorType.WaitingForData:
                    return "-";
                default:
                    return Constants.NaValue;
            }
        }

        /// <summary>
        /// Wraps the text in hashes; for example, X becomes #X#.
        /// </summary>
        private static string FormatErrorString(string error)
        {
            return string.Format("#{0}#", error);
        }

        private static void UpdateCodesFromXml()
        {
            try
            {
                foreach (var fieldNameMap in DynamicCodes.GetCodesFromXml())
                {
                    Constants.FieldMap[fieldNameMap.Item1] = fieldNameMap.Item2;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception in Updating codes from XML", ex);
            }
        }

        /// <summary>
        /// Makes sure the current thread has a synchronization context that posts back to this
        /// thread, and throws if none can be obtained.
        /// </summary>
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1", Justification = "Verified state in ctor")]
        private static SynchronizationContext GetSynchronizationContext()
        {
            // A plain SynchronizationContext posts to the thread pool rather than to this thread,
            // so it is removed to make room for a WinForms one.
            if (SynchronizationContext.Current != null && SynchronizationContext.Current.GetType() == typeof(SynchronizationContext))
            {
                Log.Warn("Default SynchronizationContext being used. Clearing.");
                SynchronizationContext.SetSynchronizationContext(null);
            }

            if (SynchronizationContext.Current == null)
            {
                Log.Debug("No current SynchronizationContext.  Constructing a WinForm control to generate one.");
                // Creating a WinForms control installs a WindowsFormsSynchronizationContext on the
                // current thread; the control itself is not needed afterwards.
                var dummyControl = new Control();
                dummyControl.Dispose();
            }

            var context = SynchronizationContext.Current;
            if (context != null)
            {
                return context;
            }

            throw new Exception("SynchronizationContext.Current is null.");
        }

        /// <summary>
        /// Posts rather than calls, so UpdateNotify runs on the captured thread even when a topic
        /// changed on a feed thread; while paused it does nothing.
        /// </summary>
        private void NotifyExcelForUpdates()
        {
            if (_paused)
            {
                return;
            }

            _context.Post(p => _notifyExcelCallback.UpdateNotify(), null);
        }

        /// <summary>
        /// The posted callback reads _paused and _connectionStatus when it runs, not when it is
        /// posted, so it shows the latest state.
        /// </summary>
        private void UpdateButtons()
        {
            try
            {
                _context.Post(
                    state =>
                    {
                        CoiDirectorInternal.SetSetting("FDSLIVE.Pause.Label", _paused ? "Resume FDSLIVE" : "Pause FDSLIVE");

                        CoiDirectorInternal.SetSetting("FDSLIVE.Pause.Image", GetImageIconName(_paused, _connectionStatus));

                    }, null);
            }
            catch (Exception ex)
            {
                Log.Error("Exception caught trying to display connection status on the Toggle button.", ex);
            }
        }

        /// <summary>
        /// For example, paused and Connected gives PLAY_XCL_GREEN_32X32, while running and Inactive
        /// gives PAUSE_XCL_32X32.
        /// </summary>
        private static string GetImageIconName(bool paused, Constants.ConnectionStatus status)
        {
            return string.Format("{0}_XCL_{1}32X32", paused ? "PLAY" : "PAUSE", GetImageIconColor(status));
        }

        /// <summary>
        /// An empty string leaves out the colour part; unknown statuses are logged and also return
        /// an empty string.
        /// </summary>
        private static string GetImageIconColor(Constants.ConnectionStatus status)
        {
            switch (status)
            {
                case Constants.ConnectionStatus.Inactive:
                case Constants.ConnectionStatus.NoResponseYet:
                    return string.Empty;
                case Constants.ConnectionStatus.Connected:
                    return "GREEN_";
                case Constants.ConnectionStatus.Disconnected:
                    return "RED_";
                default:
                    Log.Error(string.Format("Unknown connection status {0}.", status));
                    return string.Empty;
            }
        }
    }
}

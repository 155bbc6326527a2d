namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System;
    using System.Linq;
    using System.Threading;
    using BelreVo.Interop.AtlasSettings;
    using Newtonsoft.Json;

    /// <summary>
    /// Complete implementation of an <see cref="ICompletionLogging"/> implementation. See the remarks on the
    /// interface as to why you probably never want to implement the interface that way.
    /// </summary>
    public class CompletionLogger : BasicCompletionLogger, CompletionLogger.ITestable
    {
        /// <summary>
        /// Tells us the current level of nested operation
        /// </summary>
        private static int CurrentLevel;

        /// <summary>
        /// Container class for the resiliency of the completion logger
        /// </summary>
        private class Resiliency
        {
            /// <summary>
            /// States of readiness of the logger. Note the order is important - code will check via > for certain items.
            /// </summary>
            private enum ResiliencyState
            {
                /// <summary>
                /// Order matters: anything after Okay stops logging, and PermanentlyDisabled must
                /// stay last so it outranks WaitingToClear.
                /// </summary>
                Okay,
                WaitingToClear,
                PermanentlyDisabled
            }

            /// <summary>
            /// The default maximum number of failures before we disable permanently.
            /// </summary>
            private const int DefaultMaxFailures = 5;

            /// <summary>
            /// Set this for testing if you wish to use a different value than the default definition
            /// </summary>
            internal int? OverrideMaxFailures;

            /// <summary>
            /// The current number of resiliency failures.
            /// </summary>
            private int _failureCount = 0;

            /// <summary>
            /// When we're waiting for state to clear, this is the ID we need to match up
            /// </summary>
            private string _idToClear;

            /// <summary>
            /// The current state of the resiliency of the logging.
            /// </summary>
            private ResiliencyState _state;

            /// <summary>
            /// Gets the current setting for maximum failures.
            /// </summary>
            private int MaxFailures => this.OverrideMaxFailures ?? DefaultMaxFailures;

            /// <summary>
            /// Tells if the resiliency setting is in a place where we should be logging.
            /// </summary>
            public bool IsReady => this._state == ResiliencyState.Okay;

            /// <summary>
            /// Tells the resiliency that an error occurred while starting a an operation. This now marks the
            /// resiliency as waiting to clear
            /// </summary>
            /// <param name="operationId">The ID of the operation to wait to clear for</param>
            public void ErrorAtStart(string operationId)
            {
                // Only the most recent failed ID is remembered, so a later start error replaces
                // the ID that the next end must match.
                this._idToClear = operationId;
                // The count is never reset, even after recovery. With the default of 5, the sixth
                // start error disables logging for the rest of the process, and nothing shown
                // resets it except ResetState.
                this._state = ++this._failureCount > this.MaxFailures ? ResiliencyState.PermanentlyDisabled : ResiliencyState.WaitingToClear;
            }

            /// <summary>
            /// Tells the resiliency about ending an operation. This determines if the previously failed operation is
            /// now properly instantiating and we can start collecting completion again.
            /// </summary>
            /// <param name="operationId">The operation ID we ended.</param>
            public void EndOperation(string operationId)
            {
                // Recovery needs the exact unlogged ID handed out by the failed start. Ending any
                // other operation leaves logging paused, and PermanentlyDisabled never clears
                // here.
                if (this._state == ResiliencyState.WaitingToClear && this._idToClear == operationId)
                {
                    this._state = ResiliencyState.Okay;
                }
            }
        }

        /// <summary>
        /// Gets the current process information
        /// </summary>
        private ProcessHelper.ProcessIdentification _currentProcessInfo = null;
        /// <summary>
        /// Filled in on first read and cached afterwards. This path is not locked, so two threads
        /// could each build an instance on first use.
        /// </summary>
        private ProcessHelper.ProcessIdentification CurrentProcessInfo
        {
            get
            {
                if (this._currentProcessInfo == null)
                {
                    this._currentProcessInfo = ProcessHelper.ProcessIdentification.FromCurrentProcess();
                }

                return this._currentProcessInfo;
            }
        }

        /// <summary>
        /// Allows the setting of the dependencies
        /// </summary>
        internal class Dependencies
        {
            /// <summary>
            /// Gets the client for completion (doesn't necessarily need to be AtlasSettings)
            /// </summary>
            public ICompletionClient CompletionClient { get; private set; }

            /// <summary>
            /// Tells if we're on the main thread (like the caller wants to tell us)
            /// </summary>
            public bool IsOnMainThread { get; private set; }

            /// <summary>
            /// Tells whether we should intentionally throw an exception when doing the main thread test
            /// </summary>
            public bool ShouldThrowOnThreadTest { get; private set; }

            /// <summary>
            /// The array of operations to not log completion to (like LEO.Macro)
            /// </summary>
            public String[] OperationsToNotLog { get; private set; }

            /// <summary>
            /// Tell if we're an inhouse user or not
            /// </summary>
            public bool IsInhouse { get; private set; }

            /// <summary>
            /// Gets the strategy
            /// </summary>
            public ClientConfig.CompletionLogStrategy Strategy { get; private set; }

            /// <summary>
            /// Constructor for the dependencies
            /// </summary>
            public Dependencies(
                ICompletionClient completionClient,
                bool isOnMainThread,
                bool isInhouse,
                ClientConfig.CompletionLogStrategy strategy,
                string[] operationsToNotLog = null,
                bool shouldThrowOnThreadTest = false)
            {
                // A null client is rejected only later, in ITestable.SetDependencies, not here.
                this.CompletionClient = completionClient;
                this.IsOnMainThread = isOnMainThread;
                this.ShouldThrowOnThreadTest = shouldThrowOnThreadTest;
                this.IsInhouse = isInhouse;
                this.Strategy = strategy;
                // A null list is allowed here and means the built-in exclusion list stays in
                // effect.
                this.OperationsToNotLog = operationsToNotLog;
            }
        }

        /// <summary>
        /// The list of operations that This class should not log timing for.
        /// </summary>
        private static readonly string[] OperationsToNotLog =
            {
                "LEO.UDF",
                "LEO.Macro",
                "PreInit.InitializeWinForms",
                "Sidebar.ReParent",
                "Sidebar.WindowChange",
                "PersistToolbarLocations",
                "MenuAddin.ActivateALVATECContext",
                "RalroMexExcel.DMOnEntry",
                "RalroMexExcel.GetDMCoiHandler",
                "RalroMexExcel.AppDisconnect",
                "RalroMexWord.AfterPasteEvent",
                "RalroMexWord.BeforePasteEvent",
                "RalroMexWord.CopyEvent"
            };

        /// <summary>
        /// This is a valid thread safety measure - we can't control how multiple plugins/products can call us.
        /// </summary>
        private static object ThreadSafetyLock = new object();

        /// <summary>
        /// Gets the context around the current user of a product.
        /// </summary>
        private static UserContext _context = new UserContext();

        /// <summary>
        /// Handles consistency checking for the logger.
        /// </summary>
        private static ConsistencyChecker _checker = new ConsistencyChecker();

        /// <summary>
        /// Handles resiliency for the completion logger.
        /// </summary>
        private static Resiliency _resiliency = new Resiliency();

        /// <summary>
        /// The array of operations to not log completion to (like LEO.Macro)
        /// </summary>
        private string[] _operationsToNotLog = OperationsToNotLog;

        /// <summary>
        /// Identifies whether this completion logging instance is running on the main thread
        /// </summary>
        private Func<bool> _isOnMainThread =
            () => Thread.CurrentThread.ManagedThreadId == 1;

        /// <summary>
        /// Tells us if this is an inhouse user or not
        /// </summary>
        private Func<bool> _isInhouseUser = IsInhouseUser;

        /// <summary>
        /// The completion log strategy in the current context
        /// </summary>
        private Func<ClientConfig.CompletionLogStrategy> _completionLogStrategy =
            () => ClientConfig.CompletionLogStrategySetting;

        /// <summary>
        /// Empty constructor for this class - because it derives from the basic class we have to derive from that
        /// constructor.
        /// </summary>
        public CompletionLogger() : base() { }

        /// <summary>
        /// Checks a variable that is a nullable variable
        /// </summary>
        /// <param name="variable">The variable to check</param>
        /// <returns>True if not null and equal to true. Otherwise false.</returns>
        private static bool IsTrue(bool? variable) =>
            variable.HasValue && variable.Value;

        /// <summary>
        /// Tells if the user is an inhouse user. This bubbles up to whatever the interface implementation is.
        /// </summary>
        private static bool IsInhouseUser() =>
            IsTrue(_context.IsInhouseFromValidity) ||
            IsTrue(_context.UserNameIsInhouse);

        /// <summary>
        /// Starts an operation
        /// </summary>
        /// <param name="operationName">The name of the operation</param>
        /// <param name="parameters">Parameters to that operation</param>
        /// <returns>An operation ID generated by the product's server for correlation purposes in Usage</returns>
        public override string Start(string operationName, string parameters)
        {
            // CurrentLevel, the checker and the resiliency state are static and shared by every
            // instance, so all starts and ends are serialized through one static lock.
            lock (ThreadSafetyLock)
            {
                OperationData operation = null;
                try
                {
                    // Skipped operations still get an ID, so callers can pass it to End without
                    // branching. End recognises the prefix and leaves the level untouched.
                    if (!this.ShouldLog(operationName))
                    {
                        return this.GenerateUnloggedOperationId(operationName);
                    }

                    // The level is captured before the increment, so a top-level operation is
                    // recorded with Level 0.
                    operation = new OperationData
                    {
                        Level = CurrentLevel,
                        Name = operationName,
                        StartTime = DateTime.Now,
                        IsOnMainThread = this._isOnMainThread()
                    };

                    // The ID comes back from the completion client. If that call throws, the level
                    // is not incremented and the catch block handles the failure.
                    string operationId = this.StartWithOperationData(operation);
                    operation.OperationId = operationId;

                    // The checker is updated before the increment so it sees the same level stored
                    // on the operation.
                    _checker.StartCheck(operation, CurrentLevel);
                    CurrentLevel++;
                    return operationId;
                }
                catch (Exception ex)
                {
                    Log.Error("Could not log operation start", ex);
                    // The operation may still be null here if ShouldLog or the thread test threw.
                    _checker.StartError(operation, ex.Message, CurrentLevel);
                    string operationId = this.GenerateUnloggedOperationId(operationName);
                    // The unlogged ID is what End must receive to clear the waiting state. Because
                    // it starts with the unlogged prefix, End will not decrement the level for it.
                    _resiliency.ErrorAtStart(operationId);
                    return operationId;
                }
            }
        }

        /// <summary>
        /// Determines if we should actually log the operation or not.
        /// </summary>
        private bool ShouldLog(String operationName) =>
            _resiliency.IsReady &&
            CurrentLevel == 0 &&
            this._isOnMainThread() &&
            this.ShouldLogPerStrategy() &&
            !this.IsBlacklistedOperation(this.GetActionIdFromOperation(operationName));

        /// <summary>
        /// Given an operation name from Utility CL, gets just the action ID from that operation name
        /// </summary>
        private string GetActionIdFromOperation(string operationName)
        {
            // Everything before the first '|' is the action ID. A name without '|' is used whole.
            OperationData.SplitOperationName(operationName, out string actionId, out string _);
            return actionId;
        }

        /// <summary>
        /// Ends an operation
        /// </summary>
        /// <param name="operationId">The operation ID to end</param>
        /// <param name="serializedEndArgs">Any data to add to the end log</param>
        public override void End(string operationId, string serializedEndArgs = null)
        {
            lock (ThreadSafetyLock)
            {
                string errorMessage = null;

                try
                {
                    // This runs before the unlogged check on purpose, because the ID that clears a
                    // failure is itself an unlogged ID.
                    _resiliency.EndOperation(operationId);
                    // Unlogged IDs never raised the level, so they must not lower it. They also
                    // skip the consistency check.
                    if (this.IsUnloggedOperationId(operationId))
                    {
                        return;
                    }

                    // The level is lowered even if the server call below throws, so a failed end
                    // cannot leave nesting stuck above zero.
                    CurrentLevel--;
                    // An extra End, or one whose ID did not come from this class's Start, would
                    // otherwise push the level negative and block top-level logging.
                    if (CurrentLevel < 0)
                    {
                        errorMessage = "Operation level less than zero";
                        Log.Error(errorMessage);
                        CurrentLevel = 0;
                    }

                    base.End(operationId, serializedEndArgs);
                }
                catch (Exception ex)
                {
                    Log.Error("Could not log operation end", ex);
                    errorMessage = "Exception: " + ex.Message;
                }

                // The check runs after every logged End, including failed ones, and always clears
                // the checker's current operation.
                _checker.EndCheck(operationId, errorMessage);
            }
        }

        /// <summary>
        /// Tells if the operation is in our blacklist.
        /// </summary>
        /// <param name="actionId">The action ID to check. This SHOULD be just an action ID, but we'll check the
        /// starts-with as well.</param>
        /// <returns>True if it's in our list. Otherwise false.</returns>
        private bool IsBlacklistedOperation(String actionId)
        {
            // Any action ID starting with "AF.", in any letter case, is excluded without needing
            // to appear in the list.
            Func<String, bool> startsWith = (String operation) =>
                operation.StartsWith("AF.", StringComparison.OrdinalIgnoreCase);

            // Exact matching that ignores case against the configured list. A null action ID would
            // throw inside StartsWith above.
            Func<String, bool> equals = (String operation) =>
                this._operationsToNotLog.Contains(operation, StringComparer.OrdinalIgnoreCase);

            return startsWith(actionId) || equals(actionId);
        }

        /// <summary>
        /// Determines if, per the strategy setting, that we should log on this call.
        /// </summary>
        /// <returns></returns>
        private bool ShouldLogPerStrategy()
        {
            ClientConfig.CompletionLogStrategy strategy = this._completionLogStrategy();
            // Only Log and InhouseOnly with an inhouse user allow logging. Every other strategy
            // value suppresses it.
            return strategy == ClientConfig.CompletionLogStrategy.Log ||
                   (strategy == ClientConfig.CompletionLogStrategy.InhouseOnly && this._isInhouseUser());
        }

        #region Unlogged operations

        /// <summary>
        /// Prefix for the operation ID when we're never actuall logging completion
        /// </summary>
        private const string UnloggedPrefix = "DO_NOT_LOG_";

        /// <summary>
        /// Generates an operation ID to use when we don't intend to use it.
        /// </summary>
        /// <param name="operationName">The name of the operation we're not logging</param>
        /// <returns>The unlogged operation ID</returns>
        private string GenerateUnloggedOperationId(String operationName) =>
            UnloggedPrefix + operationName + "|" + Guid.NewGuid().ToString();

        /// <summary>
        /// Determines if an operation ID is intended to be unlogged.
        /// </summary>
        /// <param name="id">The operation ID to check</param>
        /// <returns>True if it's unlogged. Otherwise false.</returns>
        private bool IsUnloggedOperationId(string id) =>
            id.StartsWith(UnloggedPrefix);

        /// <summary>
        /// Resets the state of the logger - for unit testing.
        /// </summary>
        internal static void ResetState()
        {
            // The statics are shared process-wide, so tests must reset them between runs. The new
            // checker suppresses usage events.
            CurrentLevel = 0;
            _checker = new ConsistencyChecker(shouldLog: false);
            _resiliency = new Resiliency();
        }
        #endregion

        /// <summary>
        /// Testing interface to internal members
        /// </summary>
        internal interface ITestable
        {
            /// <summary>
            /// Sets the dependencies for this instance
            /// </summary>
            void SetDependencies(CompletionLogger.Dependencies dependencies);

            /// <summary>
            /// Tells if the ID is an ID that was indended to be unlogged.
            /// </summary>
            bool IsIdForUnloggedOperation(string id);

            /// <summary>
            /// Sets the maximum number of failures.
            /// </summary>
            void SetMaxFailures(int maxFailures);
        }

        bool ITestable.IsIdForUnloggedOperation(string id) =>
            this.IsUnloggedOperationId(id);

        void ITestable.SetMaxFailures(int maxFailures)
        {
            // This writes to the static resiliency instance, so it affects every logger until
            // ResetState runs.
            _resiliency.OverrideMaxFailures = maxFailures;
        }

        void ITestable.SetDependencies(CompletionLogger.Dependencies dependencies)
        {
            if (dependencies.CompletionClient == null)
            {
                throw new ArgumentNullException("CompletionClient");
            }

            // The client is assigned directly to the base field, which bypasses the lazy creation
            // of the default SettingsClient.
            this._completionClient = dependencies.CompletionClient;

            // The lambda reads the dependencies object on every call rather than copying values at
            // setup.
            this._isOnMainThread =
                () =>
                {
                    if (dependencies.ShouldThrowOnThreadTest)
                    {
                        throw new Exception("Expected exception for unit testing");
                    }
                    return dependencies.IsOnMainThread;
                };

            if (dependencies.OperationsToNotLog != null)
            {
                this._operationsToNotLog = dependencies.OperationsToNotLog;
            }

            this._isInhouseUser = () => dependencies.IsInhouse;
            this._completionLogStrategy = () => dependencies.Strategy;
        }
    }
}

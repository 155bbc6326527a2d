/*
 * Keeps the set of operations that have started but not finished, and decides when each is
 * reported. Pending stores an operation by id. Completed marks it done, reports success through
 * the result handler unless the end arguments cancel logging, and drops it together with any other
 * pending entry that has the same action id and start time. A timer periodically looks for pending
 * operations whose process is no longer running and reports each of them as a failure. Every read
 * or change of the pending dictionary happens under _completionLock, because both the timer
 * callback and the callers touch it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Runtime.Remoting.Contexts;

using BelreVo.Utilities.Atlas;
using static BelreVo.Utilities.Atlas.ProcessHelper;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;

namespace BelraFen.CompletionLogging
{
    class OperationTracker : IOperationTracker, OperationTracker.ITestable
    {
        /// <summary>
        /// The interval is in milliseconds and never drops below ten seconds. A setting of 0.1
        /// minutes gives 6000 ms and is raised to 10000, while 5 minutes gives 300000.
        /// </summary>
        private static double TimeBetweenChecksForOrphanedOperations = Math.Max(Config.OrphanedOperationIntervalInMinutes * 60000d, MinimumCheckInterval);

        private const double MinutesInMs = 60000;
        private const double MinimumCheckInterval = 10000;

        private ISimpleTimer _orphanedOperationChecker;
        private readonly object _completionLock = new object();

        // We remove completed operations from this dictionary.
        private Dictionary<string, OperationStartParams> _pendingOperations = new Dictionary<string, OperationStartParams>();
        private ICompletionResultHandler _resultHandler;

        /// <summary>
        /// Starts the orphan timer right away, so checks run from construction onward.
        /// </summary>
        public OperationTracker()
        {
            SetDependencies(new SimpleTimer(),
                new CompletionResultHandler());
        }

        public void Pending(string operationId, OperationStartParams operationInfo)
        {
            LogDiagnosticInfo(LogEntryType.START, operationId, operationInfo);
            lock (_completionLock)
            {
                // Dictionary.Add throws if this id is already pending.
                _pendingOperations.Add(operationId, operationInfo);
            }
        }

        public void Completed(string operationId, OperationEndParams endArgs = null)
        {
            lock (_completionLock)
            {
                OperationStartParams operation;
                // A null endArgs is replaced with default parameters, so CancelLog can always be
                // read.
                endArgs = endArgs ?? new OperationEndParams();
                if (_pendingOperations.TryGetValue(operationId, out operation))
                {
                    // Called before both the diagnostic log and the success report, each of which
                    // reads the operation's data.
                    operation.Data.MarkCompleted();
                    LogDiagnosticInfo(LogEntryType.END, operationId, operation, endArgs);
                    
                    if(!endArgs.CancelLog)
                    {
                        _resultHandler.Success(operation);
                    }
                    
                    _pendingOperations.Remove(operationId);

                    // Other pending entries with the same action id and start time are treated as
                    // duplicates of this one and removed without any success or failure report.
                    // ToList takes a snapshot, so removing from the dictionary does not break the
                    // enumeration.
                    foreach(var kv in _pendingOperations.Where(kv => kv.Value.Data.ActionId == operation.Data.ActionId && kv.Value.Data.StartTime == operation.Data.StartTime).ToList())
                    {
                        Log.Info($"Removing duplicate for operation #{operationId}: #{kv.Key}");
                        _pendingOperations.Remove(kv.Key);
                    }

                    return;
                }
                // Reached for unknown ids, including ones already completed or already removed as
                // duplicates or orphans.
                Log.Error($"No START operation exists at END with id {operationId}");
            }
        }
        
        internal interface ITestable
        {
            void SetFakeDependencies(ISimpleTimer fakeTimer = null, ICompletionResultHandler fakeResultRegistry = null);
        }

        private void SetDependencies(ISimpleTimer operationChecker, ICompletionResultHandler registry)
        {
            _resultHandler = registry;
            SetOrphanedOperationChecker(operationChecker);
        }

        private void SetOrphanedOperationChecker(ISimpleTimer checker)
        {
            // Stopping the old timer first keeps two checkers from running against the same
            // dictionary when a test swaps in a fake.
            _orphanedOperationChecker?.Stop(); // Stop old timer (if exists)
            _orphanedOperationChecker = checker;
            _orphanedOperationChecker.Start(TimeBetweenChecksForOrphanedOperations, CheckForOrphanedOperations);
        }

        private void CheckForOrphanedOperations()
        {
            try
            {
                Log.Debug("...... Checking for orphaned senders");
                lock (_completionLock)
                {
                    // Collapses the pending operations to distinct processes by
                    // ProcessIdentification equality, so each process is checked once.
                    var allProcesses = new HashSet<ProcessIdentification>(_pendingOperations.Values.Select(operation => operation.AppInfo));
                    Log.Debug($"{_pendingOperations.Count} pending operations " +
                            $"from {allProcesses.Count} process(es):\n{string.Join("\n", allProcesses)}");
                    foreach (var process in allProcesses)
                    {
                        if (!process.IsRunning())
                        {
                            // Runs while the lock is still held, so no start or end can slip in
                            // between the check and the removal.
                            HandlePendingFailureMessagesForProcess(process);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Caught and logged so that a failing check does not escape the timer callback.
                Log.Error(e);
            }
        }

        private void HandlePendingFailureMessagesForProcess(ProcessIdentification process)
        {
            // Matches processes with == and iterates over a snapshot, because entries are removed
            // inside the loop.
            foreach (var kv in _pendingOperations.Where(kv => kv.Value.AppInfo == process).ToList())
            {
                _resultHandler.Failure(kv.Value);
                _pendingOperations.Remove(kv.Key);
            }
        }

        private string OperationDiagnosticInfo(string operationId, OperationStartParams operation)
        {
            var data = operation.Data;
            var appInfo = operation.AppInfo;
            // For process "Foo", id "3|x", level 2 and name "Load", this gives "foo.exe [ID 3|x,
            // lvl 2] Load".
            return $"{appInfo.ProcessNameWithoutExtension.ToLower()}.exe [ID {operationId}, lvl {data.Level}] {data.Name}";            
        }

        private enum LogEntryType
        {
            START,
            END
        }

        private void LogDiagnosticInfo(LogEntryType logType, string operationId, OperationStartParams startInfo, OperationEndParams endArgs = null)
        {
            try
            {
                // Diagnostics are opt-in through Config. Errors here are logged rather than
                // thrown, so they never stop Pending or Completed.
                if (!Config.EnableCompletionDiagnostics)
                {
                    return;
                }
                OperationData data = startInfo.Data;
            
                string durationText = logType == LogEntryType.END
                    ? $"{data.DurationInMs}ms"
                    : "";

                string cancelText = endArgs?.CancelLog == true
                    ? "- CancelLog set to true"
                    : "";

                Log.Info($"{OperationDiagnosticInfo(operationId, startInfo)} {logType} {durationText} {cancelText}");
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        void ITestable.SetFakeDependencies(ISimpleTimer fakeTimer, ICompletionResultHandler fakeResultRegistry)
        {
            if (fakeTimer != null)
            {
                SetOrphanedOperationChecker(fakeTimer);
            }

            if (fakeResultRegistry != null)
            {
                // Either dependency can be replaced on its own, and a null argument keeps the
                // current one.
                _resultHandler = fakeResultRegistry;
            }
        }
    }
}

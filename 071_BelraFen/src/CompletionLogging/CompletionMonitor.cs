/*
 * Turns start and end calls, each carrying JSON arguments, into tracked operations. OperationStart
 * deserializes the start arguments, assigns a unique id, stores that id in the operation data and
 * registers the operation with the tracker. OperationEnd deserializes optional end arguments and
 * hands them to the tracker under the same id. Failures are logged rather than thrown, and a
 * failed start returns an id with the UNLOGGED_OPERATION_ prefix, which OperationEnd recognises
 * and ignores. Instance shares one process-wide monitor, while TestInstance builds one around a
 * supplied tracker.
 */
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using Newtonsoft.Json;
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace BelraFen.CompletionLogging
{
    class CompletionMonitor
    {
        private static readonly CompletionMonitor _instance =
            new CompletionMonitor(new OperationTracker());

        internal static CompletionMonitor Instance
        {
            get { return _instance; }
        }

        /// <summary>
        /// Shared by every instance and changed only through Interlocked.Increment, so concurrent
        /// starts get distinct sequence numbers.
        /// </summary>
        private static int OperationNumber = 0;
   
        private IOperationTracker _tracker;

        private const string UnloggedOperationPrefix = "UNLOGGED_OPERATION_";

        private CompletionMonitor(IOperationTracker tracker)
        {
            _tracker = tracker;
        }

        internal static CompletionMonitor TestInstance(IOperationTracker tracker)
        {
            return new CompletionMonitor(tracker);
        }

        internal string OperationStart(string serializedStartArgs)
        {
            OperationStartParams startParams = null;
            try
            {
                startParams = JsonConvert.DeserializeObject<OperationStartParams>(serializedStartArgs); // NBD if this throws (caught below) -- if we can't run, we can't log
                string operationId = NextOperationId(startParams);
                startParams.Data.OperationId = operationId;
                _tracker.Pending(operationId, startParams);
                // The caller must hand this id back to OperationEnd to complete the operation.
                return operationId;
            }
            catch (Exception e)
            {
                string name = startParams?.Data?.Name ?? "unknown";

                Log.Error($"Completion logging failed for START with operation {name}", e);
                // Still returns an id, so the caller has something to pass to its matching
                // OperationEnd call, which is then skipped.
                return IdForUnloggedOperation();
            }
        }

        internal void OperationEnd(string operationId, string serializedEndArgs = null)
        {
            try
            {
                if (IsUnloggedOperation(operationId))
                {
                    return;
                }

                // A null argument leaves endParams null, and the tracker then substitutes default
                // end parameters.
                OperationEndParams endParams = serializedEndArgs == null ? null : JsonConvert.DeserializeObject<OperationEndParams>(serializedEndArgs);
                _tracker.Completed(operationId, endParams);
            }
            catch (JsonSerializationException e)
            {
                Log.Error($"Failed to deserialize end arguments for operation ID{operationId}", e);
            }
            catch (Exception e)
            {
                Log.Error($"Completion logging failed for END with operation ID {operationId}", e);
            }
        }

        private static string IdForUnloggedOperation()
        {
            try
            {
                return UnloggedOperationPrefix + NextOperationId();
            }
            catch (Exception e)
            {
                Log.Error(e);
                // The bare prefix still passes IsUnloggedOperation, so the matching end call is
                // still skipped.
                return UnloggedOperationPrefix;
            }
        }

        private bool IsUnloggedOperation(string operationId)
        {
            return operationId.StartsWith(UnloggedOperationPrefix);
        }

        private static string NextOperationId(OperationStartParams operationStart = null)
        {
            string metadata = null;
            if (operationStart != null)
            {
                metadata = "|" + operationStart.Data?.Name
                    + "|" + operationStart.Data.StartTime.ToString("o")
                    + $"|{operationStart.AppInfo?.ProcessNameWithoutExtension}({operationStart.AppInfo?.WindowsProcessId})";
            }
            // For the fifth id with start data, the result looks like "5|Name|<round-trip start
            // time>|proc(1234)|" followed by a 32-hex-digit GUID with no hyphens. Without start
            // data, it is just the number, a bar and the GUID.
            return Interlocked.Increment(ref OperationNumber).ToString()
                + metadata
                + "|" + Guid.NewGuid().ToString("N");
        }
    }
}

/*
 * Reports the outcome of a tracked operation. Success and Failure share one path, which writes a
 * debug line and then, unless completion usage is disabled in Config, sends a usage-log entry
 * built by CompletionLogProperties under its SRE event name.
 */
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings.CompletionLogging;
using System;
using System.Collections.Generic;

namespace BelraFen.CompletionLogging
{
    internal class CompletionResultHandler : ICompletionResultHandler
    {
        public void Success(OperationStartParams operationStartInfo)
        {
            SendCompletionLog(CompletionType.SUCCESS, operationStartInfo);
        }

        public void Failure(OperationStartParams operationStartInfo)
        {
            SendCompletionLog(CompletionType.FAIL, operationStartInfo);
        }

        private void SendCompletionLog(CompletionType completionType, OperationStartParams operationStartInfo)
        {
            OperationData operationData = operationStartInfo.Data;

            var isSuccess = completionType == CompletionType.SUCCESS;
            // Only successes show the duration, for example " in 250ms".
            var durationText = isSuccess ? $" in {operationData.DurationInMs}ms" : "";

            Log.Debug($"Completion {completionType}{durationText}: {operationData.ActionId} " +
                            $"(Component {operationData.CoiComponentProgId})");
            if (Config.DisableCompletionUsage)
            {
                return;
            }

            var shouldLogToSre = ShouldWeTrackThisOperation(operationData);

            var usageLogProperties = new CompletionLogProperties(isSuccess, operationStartInfo, shouldLogToSre);
            Dictionary<string, string> properties = usageLogProperties.GetUsageLogProperties();
            Log.Usage(usageLogProperties.SubFields.SreEventName, properties);
        }


        private bool ShouldWeTrackThisOperation(OperationData data)
        {
            // A case-insensitive substring check, so "RefreshAll" or "auto_refresh" both count,
            // and a null ActionId gives false.
            return data.ActionId?.ToLower().Contains("refresh") ?? false;
        }
    }
}

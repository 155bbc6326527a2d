/*
 * Turns a finished TokenTimerDatabase into one TokenTimerMetadata record and reports it two ways.
 * The record is written as a compact JSON line to the log4net log, and it is sent through
 * LogUsageUtilities as a usage event named Startup, with the record stored under the Stats
 * property. Print checks its contract and then hands the work to the static PrintImpl.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using log4net;
using BelreVo.Platform.Application.ICS.General.Utilities;

namespace BelreVo.Platform.Application.ICS.General.StartupTimingManager
{
    /// <summary>
    /// This class is similar to PrintByThreadPrinter, except rather than provide a stream, this class will
    /// provide a string connection to Atlas instead.
    /// </summary>
    public class AtlasLogTimerPrinter : ITokenTimerDatabasePrinter
    {
        private const string AtlasUsageEventName = "Startup";
        private const string PayloadPropertyName = "Stats";

        private static readonly ILog Log = LogManager.GetLogger(typeof (AtlasLogTimerPrinter));

        public void Print(TokenTimerDatabase database, int instanceId, Guid guid)
        {
            Contract.Requires(database != null);
            PrintImpl(database, instanceId);
        }

        private static void PrintImpl(TokenTimerDatabase database, int instanceId)
        {
            // Copies most fields straight from the database. StartType is derived from instanceId,
            // and StartupTime is computed from the UI startup section.
            var s = new TokenTimerMetadata
            {
                ChartTemplateFilePath = database.ChartPath,
                StylesetFilePath = database.StylsetPath,
                Identifier = database.Identifier,
                StartType = GetStartupType(instanceId),
                IsFendemexRunning = database.IsFendemexRunning,
                IsThirdpipeFailing = database.IsThirdpipeFailing,
                MultipleInstances = database.MultipleInstancesDetected,
                StartupTime = GetStartupTimeInMilliseconds(database),
                HostProcess = database.HostProcess,
                StartupReason = database.StartupReason
            };

            //This logs the metadata to a log file.
            var jsonString =  Newtonsoft.Json.JsonConvert.SerializeObject(s, Newtonsoft.Json.Formatting.None);
            Log.Info(jsonString);
            
            LogUsageUtilities.LogAsJsonValue(AtlasUsageEventName, PayloadPropertyName, s);
        }

        private static long GetStartupTimeInMilliseconds(TokenTimerDatabase database)
        {
            // Finds the section by the token name that the singleton StartupTimingManager exposes,
            // so both sides must use the same name. For example, StartTime 1200 and EndTime 4700
            // give 3500 ms. The subtraction is checked, so an overflow throws instead of wrapping.
            var startupSection = database.GetSection(StartupTimingManager.Instance.UIStartupToken);
            return checked(startupSection.EndTime - startupSection.StartTime);
        }

        private static string GetStartupType(int instanceId)
        {
            // When IDs come from StartupTimingManager.GetNewInstanceId, they start at 1. The first
            // instance is therefore reported as Cold and every later instance as Warm.
            if (instanceId == 1)
            {
                return StartupType.Cold.GetDescription();
            }

            return StartupType.Warm.GetDescription();
        }
    }
}

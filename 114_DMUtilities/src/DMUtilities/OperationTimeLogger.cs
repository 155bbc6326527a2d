/*
 * Times one operation from construction to Dispose and, when logging is enabled, reports the
 * elapsed seconds with any extra stats through Logger.LogTiming. AddTimingStat collects extra
 * numbers along the way, and EnableLogAverageTime makes Dispose add a per-iteration average before
 * logging. Every public member catches and logs its own exceptions, so invalid arguments are
 * recorded in the log rather than thrown to the caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using EvtaTra.Utilities;

namespace DMUtilities
{
    public class OperationTimeLogger: IDisposable
    {
        private const string AverageTimeStatName = "averageTimeElapsed";

        private readonly Stopwatch _timer;
        private readonly string _operationName;
        private readonly string _actionId;
        /// <summary>
        /// Created on first access; Dispose reads it whenever logging is on, so an empty dictionary
        /// is passed when no stats were added.
        /// </summary>
        private readonly Lazy<Dictionary<string, string>> _timingStats = new Lazy<Dictionary<string, string>>();
        private bool _shouldWriteToLog;
        private int _totalIterations;

        public OperationTimeLogger(string operationName, string actionId, bool shouldWriteToLogger = true)
        {
            try
            {
                _timer = Stopwatch.StartNew();
                _operationName = operationName;
                _actionId = actionId;
                _shouldWriteToLog = shouldWriteToLogger;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        public void EnableWriteToLog()
        {
            _shouldWriteToLog = true;
        }

        public void AddTimingStat(string statKey, double statValue)
        {
            try
            {
                if (string.IsNullOrEmpty(statKey)) throw new ArgumentException("statKey is null or empty");
                if (double.IsNaN(statValue)) throw new ArgumentException("statValue is not a number");

                // G17 with invariant culture keeps every digit of the double and always uses '.',
                // so 0.375 becomes "@JSON:0.375"; a repeated key overwrites the earlier value.
                var convertedStatValue = @"@JSON:" + statValue.ToString("G17", CultureInfo.InvariantCulture);
                TimingStats[statKey] = convertedStatValue;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to add specified key/value as a stat", e);
            }
        }

        public void EnableLogAverageTime(int totalIterations)
        {
            try
            {
                // A count below one is logged and leaves any earlier setting unchanged.
                if (totalIterations < 1) throw new ArgumentOutOfRangeException(nameof(totalIterations));

                _totalIterations = totalIterations;
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        public void Dispose()
        {
            try
            {
                _timer.Stop();
                if (_shouldWriteToLog)
                {
                    // ElapsedMilliseconds counts whole milliseconds, so sub-millisecond time is
                    // dropped; 1500 ms gives 1.5.
                    var elapsedTimeInSeconds = _timer.ElapsedMilliseconds / 1000f;

                    if (_totalIterations >= 1)
                    {
                        // With 1.5 s over 4 iterations this is 0.375, rounded to six decimals and
                        // stored under averageTimeElapsed before the stats are logged.
                        var averageTimeElapsedSeconds = Math.Round(elapsedTimeInSeconds / _totalIterations, 6);
                        AddTimingStat(AverageTimeStatName, averageTimeElapsedSeconds);
                    }
                    
                    Logger.LogTiming(_operationName, elapsedTimeInSeconds, _actionId, TimingStats);
                }
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }            
        }

        private Dictionary<string, string> TimingStats => _timingStats.Value;
    }
}

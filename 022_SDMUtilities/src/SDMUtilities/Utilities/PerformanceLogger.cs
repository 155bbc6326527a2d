/*
 * Extends the shared performance logger so that timings logged into usage also go to UsageLogger.
 */
using EvtaTra.Utilities;
using System;

namespace SDMUtilities.Utilities
{
    public class PerformanceLogger : DMUtilities.PerformanceLogger
    {
        public PerformanceLogger(string description, bool shouldLogIntoUsage) : base(description, shouldLogIntoUsage) { }
        public PerformanceLogger(string description) : base(description) { }

        /// <summary>
        /// Runs the base logging first, then records the same description and elapsed time with
        /// UsageLogger.
        /// </summary>
        protected override void LogIntoUsage(string description, double timeDiff)
        {
            base.LogIntoUsage(description, timeDiff);
            UsageLogger.Log(description, timeDiff);
        }

        public static void LogPerformanceEntry(string description, DateTime baseLine, bool shouldLogIntoUsage)
        {
            // Builds a one-off logger and logs the time elapsed since baseLine.
            new PerformanceLogger(description, shouldLogIntoUsage).LogPerformanceEntry(baseLine);
        }
    }
}

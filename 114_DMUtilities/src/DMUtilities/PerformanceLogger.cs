/*
 * Measures wall-clock time with DateTime.Now, either from construction to Dispose or from a given
 * baseline, and writes it as a "Time spent on [x] is: n ms." line. Log output is gated by a
 * registry flag that is read on every check. The optional usage path calls the virtual
 * LogIntoUsage, which is empty here, so only a subclass gives it effect.
 */
using System;
using System.Runtime.CompilerServices;
using EvtaTra.Utilities;
using Microsoft.Win32;

namespace DMUtilities
{
    public class PerformanceLogger : IDisposable
    {
        private readonly bool _shouldLogIntoUsage;
        private const string PerformanceEntryFormattingString = "Time spent on [{0}] is: {1} ms.";

        private readonly DateTime _constructTimeStamp;
        private readonly string _description;

        public PerformanceLogger(string description)
        {
            _constructTimeStamp = DateTime.Now;
            _description = description;
        }

        public PerformanceLogger(string description, bool shouldLogIntoUsage) : this(description)
        {
            _shouldLogIntoUsage = shouldLogIntoUsage;
        }

        public static bool ShouldLogPerformance
        {
            get
            {
                try
                {
                    // Read on each call: a missing key yields null, a missing value yields the
                    // false default, and any text bool.Parse rejects also ends as false.
                    var registryValue = Registry.GetValue(@"HKEY_CURRENT_USER\Software\BelreVo\SourceDocumentManager", "ShouldLogPerformance", false);
                    return registryValue != null && bool.Parse(registryValue.ToString());
                }
                catch (Exception)
                {
                    return false;
                }
            }
        }

        protected virtual void LogIntoUsage(string description, double timeDiff)
        {
        }

        public void Dispose()
        {
            try
            {
                var timeDiff = (DateTime.Now - _constructTimeStamp).TotalMilliseconds;
                var description = string.Format(PerformanceEntryFormattingString, _description, timeDiff);
                // Debug level here, unlike the Info level used by both LogPerformanceEntry
                // overloads.
                if(ShouldLogPerformance) Logger.LogDebug(description);
                if (_shouldLogIntoUsage) LogIntoUsage(_description, timeDiff);
            }
            catch (Exception e)
            {
                Logger.LogError(e);
            }
        }

        /// <summary>
        /// Unlike the instance overload, this one logs regardless of the registry flag.
        /// </summary>
        public static void LogPerformanceEntry(string description, DateTime baseline)
        {
            var timeDiff = (DateTime.Now - baseline).TotalMilliseconds;
            Logger.LogInfo(string.Format(PerformanceEntryFormattingString, description, timeDiff));
        }

        public void LogPerformanceEntry(DateTime baseline)
        {
            var timeDiff = (DateTime.Now - baseline).TotalMilliseconds;
            if (ShouldLogPerformance)
            {
                Logger.LogInfo(string.Format(PerformanceEntryFormattingString, _description, timeDiff));
            }
            if (_shouldLogIntoUsage) LogIntoUsage(_description, timeDiff);
        }
    }
}

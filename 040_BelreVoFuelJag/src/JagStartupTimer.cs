 #region Using
using System;
using System.Collections.Generic;
using System.Diagnostics;
using BelreVo.Utilities.Office;
#endregion

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// There is one instance, but all state is static and shared by every caller.
    /// </summary>
    public sealed class JagStartupTimer
    {
        //create the singleton instance
        private static readonly JagStartupTimer Instance = new JagStartupTimer();

        private static Dictionary<string, double> timings;
        private static string _currentMetric;
        private static Stopwatch _sw;


        /// <summary>
        /// Creates the Singleton and establishes that all variables are initialized 
        /// </summary>
        private JagStartupTimer()
        {
            timings = new Dictionary<string, double>();
            _currentMetric = "";
            _sw = new Stopwatch();
        }


        /// <summary>
        /// gets the singleton instance associated with the class
        /// </summary>
        public static JagStartupTimer Singleton
        {
            get { return Instance; }
        }


        /// <summary>
        /// Session that starts a timer to record the metric to record in one of the sessions
        /// </summary>
        /// <param name="metric">the name to use specifically in the csproc call to splunk to record the startup timings</param>
        public void StartTiming(string metric)
        {
            try
            {
                // Starting a new metric closes the running one first. Consecutive StartTiming
                // calls therefore record back-to-back segments with no gap.
                if (_sw.IsRunning)
                {
                    StopTiming();
                }
                _currentMetric = metric;
                _sw.Start();
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e);
            }
        }


        /// <summary>
        /// StopTiming: stops the timer that started at the beginning of the previous session
        /// and records its elapsed time
        /// </summary>
        void StopTiming()
        {
            try
            {
                _sw.Stop();
                // A metric name can be recorded only once per CompleteTiming cycle. Dictionary.Add
                // throws on a repeat, and the catch only logs it.
                timings.Add(_currentMetric, _sw.Elapsed.TotalSeconds);
                _currentMetric = "";
                _sw.Reset();
            }
            catch(Exception e)
            {
                OfficeLogger.Error(e); 
            }
        }


        /// <summary>
        /// Dump results to csproc call
        /// </summary>
        public void CompleteTiming()
        {
            // If nothing is running, this records a zero duration under the current name, which is
            // "" when no metric was started.
            StopTiming();
            LogStartupTiming();
        }


        /// <summary>
        ///  logStartupTiming: logs the time metric with the processing for ag3startup for splunk
        /// </summary>
        void LogStartupTiming()
        {
            try
            {
                Dictionary<string, string> properties = new Dictionary<string, string>();
                double totalTime = 0.0;
                foreach (KeyValuePair<string, Double> entry in timings)
                {
                    // The total is the sum of all segments. For example, 1.2 s and 0.3 s give 1.5.
                    totalTime += entry.Value;
                    properties.Add(entry.Key, entry.Value.ToString());
                }
                // Cleared before logging, so the next startup begins with no entries even if
                // logging fails.
                timings.Clear();
                JagLogger.logTime(Convert.ToSingle(totalTime),
                                  "AG3StartupTime",
                                  properties);
            }
            catch (Exception e)
            {
                OfficeLogger.Error(e); 
            }
        }
    }
}

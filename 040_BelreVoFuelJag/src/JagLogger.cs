using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.Fuel.Jag
{
    /// <summary>
    /// Static class for logging Active Graph timings.
    /// </summary>
    public static class JagLogger
    {
        /// <summary>
        /// One shared instance is created when the type initializes and is used for every call.
        /// </summary>
        private static JagLoggerImpl _logger = new JagLoggerImpl();
        
        /// <summary>
        /// Log a timing.
        /// </summary>
        /// <param name="seconds">Seconds</param>
        /// <param name="usageEventName">Name of the operation being timed</param>
        /// <param name="extraProperties">Additional properties to send with the timing</param>
        public static void logTime(float seconds, string usageEventName, 
            Dictionary<string, string> extraProperties = null)
        {
            _logger.LogJagTime(seconds, usageEventName, extraProperties);
        }
    }
    
    internal class JagLoggerImpl : Logger
    {
        protected override string ErrorEventName => "JagError";
        
        protected override string TimingEventName => "AG3PcTiming";
        
        public void LogJagTime(float seconds, string usageEventName, 
            Dictionary<string, string> extraProperties = null)
        {
            // Logging failures are reported through OfficeLogger, so timing a call never throws to
            // the caller.
            try
            {
                // The product tag and version are fixed, and the operation name travels as the
                // usage event name.
                LogTiming(TimingEventName, seconds, "AG3", "1.0.0", extraProperties, usageEventName);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }
    }
}

/*
 * Logs one sidebar event named by the entry given; the base sends empty parameters, which
 * subclasses replace by overriding UsageLogParameters.
 */
using BelreVo.TaskPane.Lib;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class OutputUsageLogger
    {
        public OutputUsageLogger(string entry)
        {
            UsageLogEntry = entry;
        }

        protected string UsageLogEntry { get; set; }

        protected virtual Dictionary<string, string> UsageLogParameters => new Dictionary<string, string>();

        public virtual void LogUsage()
        {
            TPLogger.LogSidebarEvent(UsageLogEntry, UsageLogParameters);
        }
    }
}

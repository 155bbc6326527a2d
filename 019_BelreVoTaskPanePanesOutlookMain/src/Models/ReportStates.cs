using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Model holding the report states.
    /// </summary>
    public class ReportStates
    {
        private readonly IDictionary<string, ReportState> _reportStates;

        /// <summary>
        /// Default constructor
        /// </summary>
        public ReportStates()
        {
            // Keys are compared with the default string comparer, so lookups are case sensitive.
            _reportStates = new Dictionary<string, ReportState>();
        }

        /// <summary>
        /// Initializes the ReportStates class with key and reportState
        /// </summary>
        /// <param name="key">report key</param>
        /// <param name="reportState">state of the report</param>
        public void Add(string key, ReportState reportState)
        {
            // Dictionary.Add throws ArgumentException on a duplicate key and ArgumentNullException
            // on a null key, so callers must Clear before reloading the same keys.
            _reportStates.Add(key, reportState);
        }

        /// <summary>
        /// Clear all the reports
        /// </summary>
        public void Clear()
        {
            _reportStates.Clear();
        }

        /// <summary>
        /// Check if report states contains report key
        /// </summary>
        /// <param name="key">report key to be checked</param>
        /// <returns>true if report contains key. false otherwise</returns>
        public bool Contains(string key)
        {
            return _reportStates.ContainsKey(key);
        }

        /// <summary>
        /// Fetch the state from report states based on report key.
        /// </summary>
        /// <param name="key">The report key to be checked</param>
        /// <returns>The report state, or null if the key isn't found</returns>
        public ReportState Fetch(string key)
        {
            // A null key makes TryGetValue throw rather than return null.
            ReportState ret;

            if (!_reportStates.TryGetValue(key, out ret))
            {
                return null;
            }

            return (ret);
        }
    }
}

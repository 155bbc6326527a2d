using BelreVo.Platform.Application.ICS.Core.Logging;
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    /// <summary>
    ///     Info for saving an overall log info with detailed log objects.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class CompositeLogEntry
    {
        [JsonProperty]
        public long OverallTime { get; private set; }

        private int _callCount;

        /// <summary>
        /// Written only when there was more than one call. A single call omits the field because
        /// null values are ignored.
        /// </summary>
        [JsonProperty("NumberOfCalls", NullValueHandling = NullValueHandling.Ignore)]
        private int? NumberOfCallsSerialize => _callCount > 1 ? _callCount : (int?) null;

        [JsonProperty("Calls", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, object> LogObjects { get; private set; }

        #region Time

        private class Time : ITime
        {
            public Time()
            {
            }

            public Time(long milliseconds)
            {
                Milliseconds = milliseconds;
            }

            public long Milliseconds
            {
                get
                {
                    Contract.Ensures(Contract.Result<long>() >= 0);
                    return _milliseconds;
                }            
                set { _milliseconds = value; }
            }

            long _milliseconds;
        }

        #endregion

        #region Public methods

        #region AddEntry
        /// <summary>
        /// A null object counts as a plain timing. OverallTime is the sum of all times added, so
        /// with two calls of 30 and 50 ms it becomes 80.
        /// </summary>
        public void AddObjectEntry(object logObj, long time)
        {
            if (logObj == null)
            {
                AddPlainTimeObject(time);

                // over loaded by adding, not always equal to total time 
                // (for example, if timing a task with a time entry and then a composite entry
                OverallTime += time;
                return;
            }

            // Timing objects take the measured time, overwriting any value they already had.
            if (logObj is ITime) (logObj as ITime).Milliseconds = time;

            AddLogObject(logObj, time);

            OverallTime += time;
        }

        private void AddLogObject(object logObject, long time)
        {
            AddPreviousTimeIfNeeded();  // if this is the first time but there are time entries, add that time

            LogObjects = LogObjects ?? new Dictionary<string, object>();
            // Keys are Call1, Call2 and so on, in call order. The count is shared with plain
            // timings so the numbering stays continuous.
            LogObjects.Add("Call" + (++_callCount), logObject);
        }

        /// <summary>
        /// While no detail objects exist, plain timings only bump the count, so the Calls
        /// dictionary stays absent and only the totals are serialized.
        /// </summary>
        private void AddPlainTimeObject(long time)
        {
            AddPreviousTimeIfNeeded();  // if this is the first time but there are time entries, add that time

            if (LogObjects == null)
            {
                ++_callCount;  // if there was a time entry first, any subsequent entry must show the number of calls
                return;
            }

            LogObjects.Add("Call" + ++_callCount, new Time(time));
        }

        /// <summary>
        /// When the first dictionary is created after plain timings, their summed time is folded
        /// into one entry under the latest call number. For example, after two plain calls
        /// totalling 80 ms, the next object adds Call2 = 80 and then Call3.
        /// </summary>
        private void AddPreviousTimeIfNeeded()
        {
            if (LogObjects == null && _callCount > 0)
            {
                LogObjects = new Dictionary<string, object>();
                LogObjects.Add("Call" + _callCount, new Time(OverallTime));
            }
        }

        #endregion

        #endregion
    }
}

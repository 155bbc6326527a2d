using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// A grouped (keyed by ticker) collection of RealTimeMessages
    /// </summary>
    public class SerializableRealTimeMessageCollection
    {
        // this is a private readonly value - it's fine to not instrument
        private readonly Dictionary<string, List<SerializableRTMessage>> _realTimeMessagesByTicker;

        /// <summary>
        /// <see cref="IList{T}.Count"/>
        /// <para>This property is not instrumented because it's trivial to check and side-effect free</para>
        /// </summary>
        public int Count
        {
            // Counts every message across all ticker groups, so the whole collection is walked on
            // each read; two messages for the same ticker count twice.
            get { return _realTimeMessagesByTicker.SelectMany(kvp => kvp.Value).Count(); }
        }

        /// <summary>
        /// Returns a List of the <see cref="SerializableRTMessage"/> in this grouped collection.
        /// <para>This builds a completely new list each time it's called, so adding or removing from the returned value will have no effect on the actual collection.</para>
        /// </summary>
        public IList<SerializableRTMessage> ToList()
        {
            // Order is by ticker group, and within a group by insertion order, not the order the
            // messages were passed to the constructor.
            return _realTimeMessagesByTicker.SelectMany(kvp => kvp.Value).ToList();
        }

        /// <summary>
        /// Create a new SerializableRealTimeMessageCollection
        /// </summary>
        /// <param name="realTimeMessages">The RTMessages that you want grouped by ticker</param>
        public SerializableRealTimeMessageCollection(IEnumerable<SerializableRTMessage> realTimeMessages)
        {
            Contract.Requires(realTimeMessages != null);
            // Groups by the normalized ticker, so keys differ from the raw message keys whenever a
            // key contains a colon.
            _realTimeMessagesByTicker = GenerateTickMessagesByTicker(realTimeMessages);
        }

        /// <summary>
        /// Thin wrapper around the internal dictionary's .TryGetValue
        /// <para>Output Contract REALLY isn't valid here.  Just eliminated a null reference exception.</para>
        /// </summary>
        /// <param name="ticker">The ticker to look up</param>
        /// <param name="realTimeMessages">The RealTimeMessages that that ticker has references to</param>
        /// <returns>Whether or not the ticker was found</returns>
        public bool TryGetValue(string ticker, out List<SerializableRTMessage> realTimeMessages)
        {
            // The lookup uses the dictionary's default ordinal comparer on normalized tickers, so
            // a raw key with a colon suffix will not be found.
            return _realTimeMessagesByTicker.TryGetValue(ticker, out realTimeMessages);
        }

        /// <summary>
        /// Construct a SerializableRealTimeMessageCollection from raw json.
        /// </summary>
        /// <param name="json">The raw json</param>
        /// <param name="onFail">Callback for when deserization fails</param>
        /// <returns>A SerializableRealTimeMessageCollection, or null if the json was malformed</returns>
        public static SerializableRealTimeMessageCollection FromJson(string json, Action<Exception> onFail)
        {
            // Only deserialization failures reach onFail and yield null; an exception thrown while
            // grouping is not caught here.
            Contract.Requires(json != null);
            IList<SerializableRTMessage> messages;
            try
            {
                messages = JsonConvert.DeserializeObject<List<SerializableRTMessage>>(json);
            }
            catch (Exception e)
            {
                onFail?.Invoke(e);
                // A null return means parsing threw; onFail may itself be null, in which case the
                // failure is silent.
                return null;
            }
            // Json text "null" deserializes without throwing to a null list, which then fails the
            // constructor's non-null requirement.
            return new SerializableRealTimeMessageCollection(messages);
        }

        /// <summary>
        /// Builds ticker groups in one pass; duplicates are kept, so the same message can appear
        /// twice in a group.
        /// </summary>
        private static Dictionary<string, List<SerializableRTMessage>> GenerateTickMessagesByTicker(IEnumerable<SerializableRTMessage> realTimeMessages)
        {
            Contract.Requires(realTimeMessages != null);
            Contract.Ensures(Contract.Result<Dictionary<string, List<SerializableRTMessage>>>() != null);

            var tickMessagesByTicker = new Dictionary<string, List<SerializableRTMessage>>();
            foreach (var realTimeMessage in realTimeMessages)
            {
                // Throws if a message key is null, since normalization calls IndexOf on it.
                var normalizedTicker = SerializableRTMessage.NormalizeTicker(realTimeMessage);
                tickMessagesByTicker.GetOrAdd(normalizedTicker, kvp => new List<SerializableRTMessage>()).Add(realTimeMessage);
            }
            return tickMessagesByTicker;
        }        
    }
}

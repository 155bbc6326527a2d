using System;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel.Design;
using BelreVo.Interop.EvdaRex;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// A serializable copy of an <see cref="IRT_Message"/>.
    /// <para>The message's flags and all of its existing field data are copied, so it can be written to and read from json.</para>
    /// </summary>
    /// <seealso cref="IRT_Message"/>
    [JsonObject(MemberSerialization.OptIn)]
    public class SerializableRTMessage : IRT_Message
    {
        /// <summary>
        /// Lets Json.NET build an empty instance and fill the opted-in properties; the data
        /// dictionary stays null if "FieldData" is absent from the json.
        /// </summary>
        [JsonConstructor]
        private SerializableRTMessage() { }

        public SerializableRTMessage(IRT_Message msg)
        {
            Contract.Requires(null != msg);
            // Only fields that exist on the source message are copied, so count and empty reflect
            // the present fields only.
            data = new Dictionary<FIDS, string>();
            key = msg.key;
            error = msg.error;
            closed = msg.closed;
            error_description = msg.error_description;
            complete = msg.complete;
            errno = msg.errno;
            initial = msg.initial;
            permissions = msg.permissions;
            stale = msg.stale;
            stale_reason = msg.stale_reason;
            update = msg.update;
            // Probes every FIDS value once; a FIDS value listed twice in the enum would make Add
            // throw on the duplicate key.
            foreach (FIDS fidId in Enum.GetValues(typeof(FIDS)).Cast<FIDS>())
            {
                if (msg.exists((int)fidId))
                {
                    data.Add(fidId, msg.get((int)fidId));
                }
            }
        }
        /// <inheritdoc />
        [JsonProperty("Closed")]
        public bool closed { get; set; }

        /// <inheritdoc />
        [JsonProperty("Complete")]
        public bool complete { get; set; }

        /// <inheritdoc />
        //  + > 0    -> Get has some data (relevant - you may not have requested/subscribed to the fids yet)
        //  + == 0   -> Get has no (relevant) data
        public int count => data.Count;

        /// <inheritdoc />
        //  + true !Get == empty -> No FDS Properties 
        //  + false == !empty || !(MsgCount > 0) -> No available fields on get()
        //      \ A message can be 'empty', but posses results
        public bool empty => !data.Any();

        /// <inheritdoc />
        [JsonProperty("Errno")]
        [JsonConverter(typeof(EnumJsonConverter<rt_errno>))]
        public rt_errno errno { get; set; }

        /// <inheritdoc />
        [JsonProperty("Error")]
        public bool error { get; set; }

        /// <inheritdoc />
        [JsonProperty("ErrorMessage")]
        public string error_description { get; set; }

        /// <inheritdoc />
        [JsonProperty("Initial")]
        public bool initial { get; set; }

        /// <inheritdoc />
        [JsonProperty("Ticker")]
        public string key { get; set; }

        /// <inheritdoc />
        [JsonProperty("Permissions")]
        public string permissions { get; set; }

        /// <inheritdoc />
        [JsonProperty(PropertyName = "Stale")]
        public bool stale { get; set; }

        /// <inheritdoc />
        [JsonProperty(PropertyName = "Stale_reason")]
        public string stale_reason { get; set; }

        /// <inheritdoc />
        [JsonProperty(PropertyName = "Update")]
        public bool update { get; set; }

        [JsonProperty("FieldData")]
        [JsonConverter(typeof(MockRTMessageDictionaryJsonConverter))]
        public IDictionary<FIDS, string> data { get; set; }

        public bool exists(int fid)
        {
            // Throws if data is null, which happens after deserializing json with no "FieldData".
            return data.ContainsKey((FIDS)fid);
        }

        public string get(int fid)
        {
            // A missing field reads as an empty string, so callers cannot tell it from a present
            // but empty value without exists.
            return data.TryGetValue((FIDS)fid, out var val) ? val : string.Empty;
        }

        public string get_by_idx(int idx, out int fid)
        {
            // Index order follows the dictionary's enumeration, which matches the order fields
            // were added here.
            var kvp = data.ElementAtOrDefault(idx);
            // An out-of-range index gives the default pair; a real entry whose key is FIDS value 0
            // and whose value is null looks the same and is reported as absent.
            if (kvp.Equals(default(KeyValuePair<FIDS, string>)))
            {
                fid = 0;
                return string.Empty;
            }
            fid = (int)kvp.Key;
            return kvp.Value;
        }

        /// <summary>
        /// This may seem like a silly function, but it's actually incredibly useful for debugging.
        /// BelreVo's implementation of ToString is... unfortunate.
        /// </summary>
        /// <returns></returns>
        public string to_string()
        {
            // Serializes only the JsonProperty-marked members, so count and empty are not written.
            return ToJson(this);
        }

        /// <summary>
        /// This function is used to serialize the collection into a json object
        /// <para>When we read this json-output, it's easier to parse it as an object,
        /// but to comply with ICpy's API we return a string</para>
        /// </summary>
        /// <param name="msg"></param>
        /// <returns></returns>
        public static string ToJson(SerializableRTMessage msg)
        {
            return JsonConvert.SerializeObject(msg);
        }

        /// <summary>
        /// This function is used to deserialize raw json into a collection
        /// </summary>
        /// <param name="json"></param>
        /// <returns></returns>
        public static SerializableRTMessage FromJson(string json)
        {
            return JsonConvert.DeserializeObject<SerializableRTMessage>(json);
        }

        /// <summary>
        /// This function is used to get the normalized ticker from a RealTime Message.
        /// </summary>
        /// <returns> If there is an index, returns it.  If not the key. </returns>
        public static string NormalizeTicker(IRT_Message realTimeMessage)
        {
            var ticker = realTimeMessage.key;
            // Everything from the first colon on is dropped, e.g. "ABC:XY:Z" becomes "ABC"; a key
            // with no colon is returned unchanged.
            var tickerIndex = ticker.IndexOf(':');
            if (tickerIndex > -1)
            {
                ticker = ticker.Remove(tickerIndex);
            }
            return ticker;
        }
    }
}

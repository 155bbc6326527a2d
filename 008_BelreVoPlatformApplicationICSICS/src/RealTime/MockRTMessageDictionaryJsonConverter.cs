using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Interop.EvdaRex;
using Newtonsoft.Json.Linq;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    /// <summary>
    /// Json Converter for us to falsely support ICpy's usage of IDictionaries in RealTime messages (which we use for Mock data based tests)
    /// <para>The normal Json.Serialize with a Dictionary jams itself within the <c>[Deprecated("Obsolete;data()")]</c> block in the interface</para>
    /// </summary>
    public class MockRTMessageDictionaryJsonConverter : JsonConverter
    {
        /// <summary>
        /// Only the declared property type IDictionary&lt;FIDS, string&gt; matches; a concrete
        /// Dictionary&lt;FIDS, string&gt; type does not.
        /// </summary>
        private readonly Type _targetType = typeof(IDictionary<FIDS, string>);
        /// <inheritdoc />
        public override bool CanConvert(Type objectType) => objectType == _targetType;

        /// <inheritdoc />
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            // Json.net doesn't like serialize[Deserializing] dictionaries as objects with arbitrary keys (IE no, do not pass go)
            // So instead we serialize them (via ToString) as a IEnumerable<KeyValuePair<string,string>>, then convert into an IDictionary<FIDS,string> here
            var kvpFidStrArr = serializer.Deserialize<KeyValuePair<string, string>[]>(reader);
            // A duplicate field name in the json makes ToDictionary throw.
            var fidStrDictionary = kvpFidStrArr.ToDictionary(kvp =>
            {
                FIDS fids = default(FIDS);
                // Keys must parse back to FIDS names; unknown names fail the whole message instead
                // of being skipped.
                if (!EnumExtensionMethods.TryParse(kvp.Key, out fids))
                {
                    throw new System.Runtime.Serialization.SerializationException("Unable to deserialize Enum by name");
                }
                return fids;
            }, kvp => kvp.Value);
            return fidStrDictionary;
        }

        /// <inheritdoc />
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            /*
             * Json.Net has a broken ToString or somesuch, and clearly has a lot of issue with the "msg.get( Enum Key )"
             * So convert to string representations of the enums because doing it manually (via ToString()) throws an exception (see reasoning above)
             */
            var fidDictionary = (IDictionary<FIDS, string>)value;
            // Only fields whose value is a defined FIDS name can be written; an undefined numeric
            // value throws here.
            var kvpFidStrArray = fidDictionary.ToDictionary(kvp =>
            {
                var fidAsStr = Enum.GetName(typeof(FIDS), kvp.Key);
                if (string.IsNullOrEmpty(fidAsStr))
                {
                    throw new System.Runtime.Serialization.SerializationException($"Unable to serialize Enum by name {value}");
                }
                return fidAsStr;
            }, kvp => kvp.Value).AsEnumerable().ToArray();

            // Written as an array of Key/Value pairs, the same shape ReadJson reads back.
            serializer.Serialize(writer, kvpFidStrArray);
        }
    }
}

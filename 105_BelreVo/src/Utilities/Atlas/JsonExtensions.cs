/*
 * Converts between Json.NET tokens and plain .NET values in both directions. ToObject walks a
 * token recursively, turning objects into Dictionary<string, object>, arrays into object[] and
 * scalars into int, double, string or bool. ToJToken recognises those same shapes and rebuilds
 * tokens from them, serializing anything else. ToStringArray reads a flat array of string tokens.
 */
namespace BelreVo.Utilities.Atlas {
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using Newtonsoft.Json.Linq;

    public static class JsonExtensions {

        /// <summary>
        /// Returns a plain object (string, int, double, bool, object[] or dictionary) from a JToken representation.
        /// </summary>
        /// <param name="jToken"></param>
        /// <returns></returns>
        public static object ToObject(this JToken jToken) {
            if (jToken == null) {
                return null; // handle null inputs
            }

            // Token types not listed, such as dates, are logged as a warning and become null, so
            // they do not survive a round trip through ToJToken.
            switch (jToken.Type) {
                case JTokenType.Object:
                    var objDict = new Dictionary<string, object>();

                    foreach (KeyValuePair<string, JToken> pair in jToken as JObject) {
                        objDict.Add(pair.Key, pair.Value.ToObject());
                    }

                    return objDict;
                case JTokenType.Array:
                    JArray jArray = jToken as JArray;
                    object[] returnArray = new object[jArray.Count];
                    for (int i = 0; i < jArray.Count; ++i) {
                        returnArray[i] = jArray[i].ToObject();
                    }

                    return returnArray;
                case JTokenType.Integer:
                    // Integer tokens are narrowed to int, and Float tokens become double.
                    return (int)jToken;
                case JTokenType.Float:
                    return (double)jToken;
                case JTokenType.String:
                    return (string)jToken;
                case JTokenType.Boolean:
                    return (bool)jToken;
                case JTokenType.Null:
                    return null;
                default:
                    Log.Warn("Unexpected JToken type: " + jToken.Type.ToString());
                    return null;
            }
        }

        public static string[] ToStringArray(this JArray jArray) {
            if (jArray == null) {
                return null;
            }

            string[] returnArray = new string[jArray.Count];
            for (int i = 0; i < jArray.Count; ++i) {
                // Each element goes through JToken's explicit string conversion, so a JSON null
                // element becomes a null entry.
                returnArray[i] = (string)jArray[i];
            }

            return returnArray;
        }

        /// <summary>
        /// Dictionaries and object arrays, as ToObject returns them, are converted entry by entry;
        /// other types go through JToken.FromObject serialization.
        /// </summary>
        public static JToken ToJToken(this object obj) {
            if (obj is Dictionary<string, object>) {
                // Values are converted recursively. A null value works because ToJToken is an
                // extension method and reaches the null branch below.
                return new JObject((obj as Dictionary<string, object>).Select(pair => new JProperty(pair.Key, pair.Value.ToJToken())));
            }
            // Array covariance makes a string[] match here as well, so its items become separate
            // JValues.
            if (obj is object[]) {
                return new JArray((obj as object[]).Select(item => item.ToJToken()));
            }
            if (obj is int || obj is double || obj is string || obj is bool || obj == null) {
                return new JValue(obj);
            }

            return JToken.FromObject(obj);
        }
    }
}

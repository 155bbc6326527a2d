/*
 * Carries an error code, a host message and a trace ID for a failed primitive call, and turns them
 * into a JSON object with the keys "code", "hostMessage" and "traceId".
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models
{
    internal class PrimitivesError
    {
        internal string Code { get; }
        internal string HostMessage { get; }
        internal Guid TraceId { get; }

        internal PrimitivesError(string code, string hostMessage, Guid traceId)
        {
            Code = code;
            HostMessage = hostMessage;
            TraceId = traceId;
        }

        /// <summary>
        /// Json.NET uses this overload when deserializing. The trace ID text is parsed by new
        /// Guid(string), which throws on null or malformed input.
        /// </summary>
        [JsonConstructor]
        internal PrimitivesError(string code, string hostMessage, string traceId)
        {
            Code = code;
            HostMessage = hostMessage;
            TraceId = new Guid(traceId);
        }

        internal string ToJsonString()
        {
            return JsonConvert.SerializeObject(new JObject
            {
                ["code"] = Code,
                ["hostMessage"] = HostMessage,
                ["traceId"] = TraceId.ToString()
            });
        }
    }
}

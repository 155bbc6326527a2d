/*
 * Models the status envelope a service returns, together with transfer metrics. FromJson accepts
 * either a JSON envelope or plain text. Text that is not a JSON object, fails to deserialize, or
 * yields only default values is kept whole in Result. Whitespace around the input is trimmed
 * first, so "  hello " gives Result "hello" and TransferSize 5.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceResult
    {
        [JsonConverter(typeof(StringEnumConverter))]
        public enum StatusType { None, Ok, Error, Unimplemented };

        public ServiceResult()
        {
            Status = StatusType.None;
            StatusCode = -1;
            StatusMessage = "";
            Result = "";
        }

        public StatusType Status { get; set; }
        public int StatusCode { get; set; }
        public string StatusMessage { get; set; }
        public string Result { get; set; }

        /// <summary>
        /// True once any field differs from its constructor default, so "{}" deserializes to an
        /// uninitialized result and is then stored in Result.
        /// </summary>
        public bool IsInitialized
        {
            get { return Status != StatusType.None || StatusCode != -1 || StatusMessage != "" || Result != ""; }
        }

        public static ServiceResult FromJson(string json)
        {
            ServiceResult result = new ServiceResult();

            // Empty or null input returns the default result, with TransferSize left at 0.
            if (String.IsNullOrEmpty(json))
                return result;

            try
            {
                // Give a chance to trim whitespace form the input.
                json = json.Trim();

                // Only convert to a ServiceResult if it looks like a JSON.
                if (json.StartsWith("{") && json.EndsWith("}"))
                {
                    result = JsonConvert.DeserializeObject<ServiceResult>(json);

                }
            }
            catch (Exception)
            {
                result = new ServiceResult() { Result = json };
            }

            // Handle non-conforming data as a ServiceResult.
            if (!result.IsInitialized)
                result.Result = json;

            // The size is the trimmed text length, measured whatever path was taken above.
            result.TransferSize = json.Length;

            return result;
        }

        public int TransferSize { get; set; }
        public TimeSpan TransferTime { get; set; }
        public string TransferType { get; set; }
    }
}

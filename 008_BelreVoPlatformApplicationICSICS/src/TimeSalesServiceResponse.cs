/*
 * Server reply for one query: error code and text, a key, column names and rows of values, read
 * through opt-in JSON whose key names contain spaces. Getters turn a missing string into an empty
 * one and a missing list into a new empty list. GetEmptyResponse builds an all-NA reply for
 * queries that are never sent.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System.Collections.Generic;
    using System.Linq;

    using Newtonsoft.Json;

    using BelreVo.Platform.Application.ICS.Utilities;

    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesServiceResponse
    {
        [JsonProperty("Error Code")]
        private int _errorCode;

        [JsonProperty("Key")]
        private string _key;

        [JsonProperty("Error Description")]
        private string _errorDescription;

        [JsonProperty("Field Names")]
        private List<string> _fieldName;

        [JsonProperty("Values")]
        private IEnumerable<List<object>> _values;

        public int ErrorCode
        {
            get { return _errorCode; }
            internal set { _errorCode = value; }
        }

        public string Key
        {
            get { return _key ?? string.Empty; }
            internal set { _key = value; }
        }

        public string ErrorDescription
        {
            get { return _errorDescription ?? string.Empty; }
            internal set { _errorDescription = value; }
        }

        public List<string> FieldNames
        {
            // With no list stored, each call returns a new one and changes to it are lost.
            // GetEmptyResponse assigns a list first, so its GMT_OFFSET addition is kept.
            get { return _fieldName ?? new List<string>(); }
            internal set { _fieldName = value; }
        }

        public IEnumerable<List<object>> Values
        {
            get { return _values ?? new List<List<object>>(); }
            internal set { _values = value; }
        }

        public static TimeSalesServiceResponse GetEmptyResponse(TimeSalesServiceRequest request)
        {
            var response = new TimeSalesServiceResponse();
            // Error code 0 plus one row means AddResult treats this reply as data with one NA per
            // column, not as an error.
            response.ErrorCode = 0;
            response.ErrorDescription = string.Empty;
            response.Key = request.Ticker;
            response.FieldNames = request.Fields.ToList();
            if (!response.FieldNames.Contains("GMT_OFFSET"))
            {
                response.FieldNames.Add("GMT_OFFSET");
            }
            // Every cell gets the same NA value, whatever the column.
            var oneLine = response.FieldNames.Select<string, object>(x => NA.NAFromT<string>()).ToList();
            response.Values = new List<List<object>>() { oneLine };
            return response;
        }
    }
}

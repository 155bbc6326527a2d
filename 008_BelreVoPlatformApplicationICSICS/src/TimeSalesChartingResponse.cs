using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Wraps a TimeSalesResponse which could either be a success or a failure
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class TimeSalesChartingResponse
    {
        /// <summary>
        /// The name of the field rendered in the charting service response to cleanly serialize the error code.
        /// </summary>
        [JsonProperty("Error Code")] 
        private int _errorCode;

        /// <summary>
        /// The name of the field rendered in the charting service response to cleanly serialize the symbol.
        /// </summary>
        [JsonProperty("symbol")] 
        private string _key;

        /// <summary>
        /// The name of the field rendered in the charting service response to cleanly serialize the error description.
        /// </summary>
        [JsonProperty("Error Description")] 
        private string _errorDescription;

        /// <summary>
        /// The name of the field rendered in the charting service response to cleanly serialize the fieldName.
        /// </summary>
        [JsonProperty("fields")] 
        private List<string> _fieldName;

        /// <summary>
        /// The name of the field rendered in the charting service response to cleanly serialize the values.
        /// </summary>
        [JsonProperty("data")] 
        private IEnumerable<List<object>> _values;

        /// <summary>
        /// Gets or sets the error code.
        /// </summary>
        /// <value>
        /// The error code.
        /// </value>
        public int ErrorCode { get { return _errorCode; } internal set { _errorCode = value; } }


        /// <summary>
        /// Gets or sets the request key, by default the ticker
        /// </summary>
        /// <value>
        /// The request key.
        /// </value>
        public string Key { get { return _key ?? string.Empty; } internal set { _key = value; } }

        /// <summary>
        /// Gets or sets  the error description.
        /// </summary>
        /// <value>
        /// The error description.
        /// </value>
        public string ErrorDescription
        {
            // Null descriptions read as empty, so callers never need a null check.
            get { return _errorDescription ?? string.Empty; }
            internal set {  _errorDescription = value; }
        }

        /// <summary>
        /// Gets or sets the columns that will be returned in Values
        /// </summary>
        /// <value>
        /// The list of columns.
        /// </value>
        public List<string> FieldNames
        {
            // A fresh list is returned when the JSON has no fields, so changes to it are not
            // stored.
            get { return _fieldName ?? new List<string>(); }
            internal set {  _fieldName = value; }
        }

        /// <summary>
        /// Gets or sets the values of the specified columns
        /// </summary>
        /// <value>
        /// The values.
        /// </value>
        public IEnumerable<List<object>> Values
        {
            // Missing data reads as an empty row set, which lets callers reverse or count it
            // without a null check.
            get { return _values ?? new List<List<object>>(); }
            internal set {  _values = value; }
        }

        /// <summary>
        /// Copies the parsed charting reply into the shared response type; field names and rows are
        /// passed by reference, not copied.
        /// </summary>
        public static TimeSalesServiceResponse ConvertToTimeSalesServiceResponse(
            TimeSalesChartingResponse chartingResponse)
        {
            return new TimeSalesServiceResponse()
            {
                ErrorCode = chartingResponse.ErrorCode,
                ErrorDescription = chartingResponse.ErrorDescription,
                Key = chartingResponse.Key,
                FieldNames = chartingResponse.FieldNames,
                Values = chartingResponse.Values
            };
        }
    }
}

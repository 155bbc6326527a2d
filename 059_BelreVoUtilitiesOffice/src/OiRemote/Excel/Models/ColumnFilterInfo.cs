using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the information about a column that is being filtered.
    /// </summary>
    public class ColumnFilterInfo // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// The column offset.
        /// </summary>
        [JsonProperty("columnOffset")]
        public int ColumnOffset { get; }

        /// <summary>
        /// Indicates whether the filter is on (true) or off (false).
        /// </summary>
        [JsonProperty("isOn")]
        public bool IsOn { get; }

        /// <summary>
        /// The filter criteria.
        /// </summary>
        [JsonProperty("criteria", NullValueHandling = NullValueHandling.Ignore)]
        public string? Criteria { get; }

        /// <summary>
        /// Initializes a new instance of the ColumnFilterInfo class.
        /// </summary>
        /// <param name="columnOffset">The column offset.</param>
        /// <param name="isOn">Indicates whether the filter is on (true) or off (false).</param>
        /// <param name="criteria">The filter criteria.</param>
        public ColumnFilterInfo(int columnOffset, bool isOn, string? criteria = null)
        {
            // Criteria is optional and is left out of the JSON when null, e.g. for a column whose
            // filter is off.
            ColumnOffset = columnOffset;
            IsOn = isOn;
            Criteria = criteria;
        }
    }
}

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options used when clearing contents from a range.
    /// </summary>
    public class ClearRangeOptions
    {
        /// <summary>
        /// Determines what portion of the range should be cleared.
        /// Defaults to <see cref="ClearType.All"/>.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("clearType")]
        public ClearType ClearType { get; set; } = ClearType.All;
    }
}

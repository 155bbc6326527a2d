using Newtonsoft.Json;
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// A class to hold the options for the moveRange operation.
    /// </summary>
    public class MoveRangeOptions // NOSONAR S3459: Properties initialized by JSON deserialization
    {
        /// <summary>
        /// Whether to preserve the source range after moving.
        /// </summary>
        public bool PreserveSource { get; set; }
    }
}

/*
 * Two-value chart detail option that Newtonsoft.Json reads and writes as name strings, not
 * numbers.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ChartDetailLevel
    {
        Summary,
        Full,
    }
}

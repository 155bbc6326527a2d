/*
 * NamedObjectType is written to JSON by member name through StringEnumConverter, while
 * NamedObjectProperties carries no converter attribute.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    public enum NamedObjectType
    {
        Constant,
        Range,
        Formula
    }

    public enum NamedObjectProperties
    {
        ISREFERRED
    }
}

using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Options for getting a chart image as a base64 string.
    /// </summary>
    public class GetChartImageAsBase64Options : ChartTargetOptions
    {
        /// <summary>
        /// Optional.
        /// The format of the image to return.
        /// </summary>
        [JsonProperty("format")]
        public ChartImageFormat Format { get; set; }
    }

    /// <summary>
    /// The formats used in <see cref="GetChartImageAsBase64Options"/>.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    public enum ChartImageFormat
    {
        /// <summary>
        /// Png is 0, so an unset Format serializes as "Png"; the attribute writes member names, so
        /// renaming a member changes the JSON text sent.
        /// </summary>
        Png = 0,
        Jpg,
        Bmp,
        Gif
    }
}

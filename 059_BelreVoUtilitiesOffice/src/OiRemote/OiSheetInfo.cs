using Microsoft.Office.Interop.Excel;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Represents a single worksheet.
    /// </summary>
    public sealed class SheetInfo
    {
        /// <summary>
        /// Gets or sets the sheet index.
        /// </summary>
        [JsonProperty("index")]
        public int Index { get; set; }

        /// <summary>
        /// Gets or sets the sheet name.
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the sheet type.
        /// </summary>
        [JsonProperty("type")]
        public XlSheetType SheetType { get; set; }

        /// <summary>
        /// Gets or sets the used range of the sheet.
        /// </summary>
        [JsonProperty("usedRange")]
        public string UsedRange { get; set; }

        /// <summary>
        /// Gets or sets a boolean indicating whether the sheet is visible.
        /// </summary>
        [JsonProperty("isVisible")]
        public bool? IsVisible { get; set; }

        /// <summary>
        /// Gets or sets a boolean indicating whether the sheet is protected.
        /// </summary>
        [JsonProperty("isProtected")]
        public bool? IsProtected { get; set; }
    }

    /// <summary>
    /// Options for the sheet info driver.
    /// </summary>
    public sealed class SheetInfoOptions
    {
        /// <summary>
        /// Gets or sets the properties about each sheet that will be gathered and returned to the host.
        /// </summary>
        public string[] Properties { get; set; }
    }

    /// <summary>
    /// Properties about each sheet that can be gathered.
    /// </summary>
    public enum SheetInfoProperties
    {
        /// <summary>
        /// <see cref="SheetInfo.UsedRange"/>
        /// </summary>
        UsedRange,

        /// <summary>
        /// <see cref="SheetInfo.IsVisible"/>
        /// </summary>
        IsVisible,

        /// <summary>
        /// <see cref="SheetInfo.IsProtected"/>
        /// </summary>
        IsProtected
    }
}

using Microsoft.Office.Interop.Excel;
using System;
using System.Runtime.Versioning;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Model to represent information about an Excel Worksheet
    /// </summary>
    public sealed class Sheet
    {        
        /// <summary>
        /// Gets or sets the sheet index in the <see cref="Sheets"/> collection. This is not the index reported as part of the address in an Excel formula, because that may not be equal if sheets are hidden.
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
        /// Gets or sets the address of the used range of the worksheet.
        /// </summary>
        [JsonProperty("usedRange")]
        public string UsedRange { get; set; }

        /// <summary>
        /// Gets or sets the visibility setting for the worksheet.
        /// </summary>
        [JsonProperty("visibility")]
        public string Visibility { get; set; }

        /// <summary>
        /// Gets or sets a value that determines if the worksheet is protected.
        /// </summary>
        [JsonProperty("isProtected")]
        public bool? IsProtected { get; set; }

        /// <summary>
        /// Gets or sets a value that determines if the worksheet is referenced in a workbook (any workbook) in the open Excel Application.
        /// </summary>
        [JsonProperty("isReferenced")]
        public bool? IsReferenced { get; set; }
    }
}

using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// A Schema Model to represent an individual cell in the Excel worksheet.
    /// </summary>
    public sealed class RangeInfo
    {
        /// <summary>
        /// Gets or sets the value of the cell. The value can be any primitive type (int, double, string, bool), or nothing if the cell is empty. If not defined, the default value is an empty string.
        /// </summary>
        [JsonProperty("value")]
        public dynamic Value { get; set; }

        /// <summary>
        /// Gets or sets the address of the Range, in A1-style, without the worksheet name. (ex. "A1:B3")
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }

        /// <summary>
        /// Gets or sets the Worksheet name, which the parent Range is a member of.
        /// </summary>
        [JsonProperty("worksheetName")]
        public string WorksheetName { get; set; }

        /// <summary>
        /// Gets or sets the Workbook name, which the parent Worksheet is a memeber of.
        /// </summary>
        [JsonProperty("workbookName")]
        public string WorkbookName { get; set; }

        /// <summary>
        /// Gets or sets the row of the Range in the Excel Worksheet. If not defined, the default value is -1.
        /// </summary>
        [JsonProperty("row")]
        public int Row { get; set; } = -1;

        /// <summary>
        /// Gets or sets the column of the Range in the Excel Worksheet. If not defined, the default value is -1.
        /// </summary>
        [JsonProperty("column")]
        public int Column { get; set; } = -1;

        /// <summary>
        /// Gets or sets the formula text, in US-English form.
        /// </summary>
        [JsonProperty("formula")]
        public string Formula { get; set; }

        /// <summary>
        /// Gets or sets the array formula string. The string is formatted as <code>{ = [ ~>EXTERNAL>~ ] formulaInUSEnglish }</code>.
        /// </summary>
        [JsonProperty("formulaArray")]
        public string FormulaArray { get; set; }

        /// <summary>
        /// Gets or sets the text of the cell as it was displayed last recalc. (i.e. includes number formatting, date formatting, algin left/right/center, etc.), in US-English form. The string will have all spaces trimmed.
        /// </summary>
        [JsonProperty("text")]
        public dynamic Text { get; set; }

        /// <summary>
        /// Gets or sets the format of the number as it is displayed in the cell.
        /// </summary>
        [JsonProperty("numberFormat")]
        public string NumberFormat { get; set; }

        /// <summary>
        /// Gets or sets the value that indicates whether the cell is hidden or has a filter set on it that is hiding the cell.
        /// </summary>
        [JsonProperty("hidden")]
        public bool? Hidden { get; set; }

        /// <summary>
        /// Gets or sets the value that indicates whether the row containing the cell is hidden. <c>null</c> if the value cannot be determined as a result of multiple values existing within the range.
        /// </summary>
        [JsonProperty("rowHidden")]
        public bool? RowHidden { get; set; }

        /// <summary>
        /// Gets or sets the value that indicates whether the column containing the cell is hidden. <c>null</c> if the value cannot be determined as a result of multiple values existing within the range.
        /// </summary>
        [JsonProperty("columnHidden")]
        public bool? ColumnHidden { get; set; }

        /// <summary>
        /// Gets or sets the Address of the cell that is spilling from. If the cell is not spilling from another cell, empty-string. If the parent cell is a multi-cell (e.g. A6:A10) then only the top-left cell will be returned.
        /// </summary>
        [JsonProperty("spillingToRangeAddress")]
        public string SpillingToRangeAddress { get; set; }

        /// <summary>
        /// Gets or sets the Address of the cell that is spilling from. If the cell is not spilling from another cell, empty-string. If the parent cell is a multi-cell (e.g. A6:A10) then only the top-left cell will be returned.
        /// </summary>
        [JsonProperty("spillParentAddress")]
        public string SpillParentAddress { get; set; }

        /// <summary>
        /// Gets or sets the font color of the Range's font as a number in BGR format.
        /// </summary>
        [JsonProperty("fontColor")]
        public int? FontColor { get; set; }

        /// <summary>
        /// Gets or sets the interior color of the Range as a number in BGR format.
        /// </summary>
        [JsonProperty("fillColor")]
        public int? FillColor { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="ExcelFormulaRangeToken"/>s which represent the formula associated with a cell. If a cell has a value without having a formula, then there will be exactly 1 token, but the token will be a constant.
        /// </summary>
        [JsonProperty("formulaTokens")]
        public List<ExcelFormulaRangeToken> FormulaTokens { get; set; }

        /// <summary>
        /// Gets or sets the prefix characters in the cell; e.g. <code>'120</code> has a prefixCharacter of <code>'</code>.
        /// </summary>
        [JsonProperty("prefixCharacter")]
        public string PrefixCharacter { get; set; }

        /// <summary>
        /// Gets or sets the value indicating the orientation of the text within the Range. Default <code>SimpleOrientation.Normal</code> if value does not exist.
        /// </summary>
        [JsonProperty("orientation")]
        public string Orientation { get; set; }

        /// <summary>
        /// Gets or sets the value indicating the horizontal alignment of the Range. Default <code>SimpleHorizontalAlignment.General</code> if value does not exist.
        /// </summary>
        [JsonProperty("horizontalAlignment")]
        public string HorizontalAlignment { get; set; }

        /// <summary>
        /// Gets or sets the value indicating the vertical alignment of the Range. Default <code>SimpleVerticalAlignment.Bottom</code> if value does not exist.
        /// </summary>
        [JsonProperty("verticalAlignment")]
        public string VerticalAlignment { get; set; }

        /// <summary>
        /// Gets or sets the indent level for the cell. If unavailable (e.g. merged or multi-select range), -1.
        /// </summary>
        [JsonProperty("indentLevel")]
        public int? IndentLevel { get; set; }

        /// <summary>
        /// Gets or sets the height of the Range in points. Default 0 if value is not defined.
        /// </summary>
        [JsonProperty("height")]
        public double? Height { get; set; }

        /// <summary>
        /// Gets or sets the width of the Range in points. Default 0 if value does not exist.
        /// </summary>
        [JsonProperty("width")]
        public double? Width { get; set; }

        /// <summary>
        /// Gets or sets the row height of the Range in points. Default 0 if value does not exist.
        /// </summary>
        [JsonProperty("rowHeight")]
        public double? RowHeight { get; set; }

        /// <summary>
        /// Gets or sets the column width of the Range in points. Default 0 if value does not exist.
        /// </summary>
        [JsonProperty("columnWidth")]
        public double? ColumnWidth { get; set; }

        /// <summary>
        /// Gets or sets a value indicating the Range will wrap text. Default false if value does not exist.
        /// </summary>
        [JsonProperty("wrapText")]
        public bool? WrapText { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range will use the standard width. Default false if value does not exist.
        /// </summary>
        [JsonProperty("useStandardWidth")]
        public bool? UseStandardWidth { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range will use the standard height. Default false if value does not exist.
        /// </summary>
        [JsonProperty("useStandardHeight")]
        public bool? UseStandardHeight { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range will not allow editing. Default false if value does not exist.
        /// </summary>
        [JsonProperty("allowEdit")]
        public bool? AllowEdit { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range is hidden. Default false if value does not exist.
        /// </summary>
        [JsonProperty("formulaHidden")]
        public bool? FormulaHidden { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range has an array. Default false if value does not exist.
        /// </summary>
        [JsonProperty("hasArray")]
        public bool? HasArray { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range has a formula. Default false if value does not exist.
        /// </summary>
        [JsonProperty("hasFormula")]
        public bool? HasFormula { get; set; }

        /// <summary>
        /// Gets or sets the distance, in points, from the top edge of object to the top of row 1 (on the worksheet) if the range is 1 column. Or <code>null</code> if the value cannot be determined because the range contains multiple colums.
        /// </summary>
        [JsonProperty("top")]
        public double? Top { get; set; }

        /// <summary>
        /// Gets or sets the distance, in points, from the top edge of object to the left edge of column 1 (on the worksheet) if the range is 1 row. Or <code>null</code> if the value cannot be determined because the range contains multiple rows.
        /// </summary>
        [JsonProperty("left")]
        public double? Left { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range is locked for editing. Default false if value does not exist.
        /// </summary>
        [JsonProperty("locked")]
        public bool? Locked { get; set; }

        /// <summary>
        /// GGets or sets a value indicating if cells in the Range are merged. Default false if value does not exist.
        /// </summary>
        [JsonProperty("mergeCells")]
        public bool? MergeCells { get; set; }

        /// <summary>
        /// Gets or sets the reading order for the Range. Default <c>SimpleReadingOrder.LeftToRight</c> if value does not exist.
        /// </summary>
        [JsonProperty("readingOrder")]
        public string ReadingOrder { get; set; }

        /// <summary>
        /// Gets or sets a value indicating if the Range's text will shrink if longer than the width. Default false if value does not exist.
        /// </summary>
        [JsonProperty("shrinkToFit")]
        public bool? ShrinkToFit { get; set; }

        /// <summary>
        /// Gets or sets the value indicating the format of the number as it is displayed in the Range, as a string value that is appropriate for the language. Default empty string. if value does not exist.
        /// </summary>
        [JsonProperty("numberFormatLocal")]
        public string NumberFormatLocal { get; set; }

        /// <summary>
        /// Gets or sets name of the cell's Excel style. Empty string when unavailable (e.g. range with multiple cells).
        /// </summary>
        [JsonProperty("styleName")]
        public string StyleName { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="FontInfo"/> for the Range.
        /// </summary>
        [JsonProperty("font")]
        public FontInfo Font { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="InteriorInfo"/> for the Range.
        /// </summary>
        [JsonProperty("interior")]
        public InteriorInfo Interior { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="ValidationInfo"/> for the Range.
        /// </summary>
        [JsonProperty("validation")]
        public ValidationInfo Validation { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the down diagonal of the Range.
        /// </summary>
        [JsonProperty("diagonalDown")]
        public BorderInfo DiagonalDown { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the up diagonal of the Range.
        /// </summary>
        [JsonProperty("diagonalUp")]
        public BorderInfo DiagonalUp { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the edge bottom of the Range.
        /// </summary>
        [JsonProperty("edgeBottom")]
        public BorderInfo EdgeBottom { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the edge left of the Range.
        /// </summary>
        [JsonProperty("edgeLeft")]
        public BorderInfo EdgeLeft { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the edge right of the Range.
        /// </summary>
        [JsonProperty("edgeRight")]
        public BorderInfo EdgeRight { get; set; }

        /// <summary>
        /// Gets or sets the <see cref="BorderInfo"/> for the edge top of the Range.
        /// </summary>
        [JsonProperty("edgeTop")]
        public BorderInfo EdgeTop { get; set; }

        /// <summary>
        /// Gets or sets any errors that may have occurred when trying to get the primitives with the given options.
        /// This error list is to be thought as not containing all failures that may have occurred, but rather
        /// a list of attempted property retrievals and an indication of whether a failure occurred on them or not.
        /// </summary>
        [JsonProperty("primitiveErrors")]
        public List<RangeInfoError> PrimitiveErrors { get; set; }
    }

    /// <summary>
    /// Model to represent an error that occurred during the retrieval of primitives for a set of primitive options.
    /// This error list is to be thought as not containing all failures that may have occurred, but rather
    /// a list of attempted property retrievals and an indication of whether a failure occurred on them or not.
    /// </summary>
    public sealed class RangeInfoError
    {
        /// <summary>
        /// The context details for the error, e.g. which property or property group failed.
        /// </summary>
        [JsonProperty("context")]
        public RangeInfoErrorContext Context { get; set; }

        /// <summary>
        /// The certain error code.
        /// </summary>
        [JsonProperty("code")]
        public string Code { get; set; }

        /// <summary>
        /// The human-readable error message.
        /// </summary>
        [JsonProperty("message")]
        public string Message { get; set; }
    }

    /// <summary>
    /// Details for the error context about which certain property and/or property group the error occurred when trying to get primitives in a <see cref="RangeInfo"/>.
    /// </summary>
    public sealed class RangeInfoErrorContext
    {
        /// <summary>
        /// Optional property accompanying an error code, when it occurred during a particular property retrieval.
        /// </summary>
        [JsonProperty("property")]
        public string Property { get; set; }
        /// <summary>
        /// Optional property group accompanying an error code, when it occurred during a particular property group retrieval.
        /// </summary>
        [JsonProperty("propertyGroup")]
        public string PropertyGroup { get; set; }
    }

    /// <summary>
    /// Options to control what property sets and property groups to retrieve when getting a <see cref="RangeInfo"/> for an excel range.
    /// </summary>
    public sealed class RangeInfoOptions
    {
        /// <summary>
        /// Additional properties groups to include for each <see cref="RangeInfo"/>.
        /// </summary>
        public string[] Properties { get; set; }

        /// <summary>
        /// The property groups to get primitives for on each <see cref="RangeInfo"/> item. Only the key property groups are supported.
        /// Any others will be ignored.
        /// </summary>
        public string[] PropertyGroups { get; set; }

        /// <summary>
        /// See <see cref="ExcelApplication.GetRangePrimitives(Range, IEnumerable{string}, IEnumerable{string}, bool)"/>.
        /// </summary>
        public bool IncludeEmptyCells { get; set; } = false;
    }
}

using System.Collections.Generic;

using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Represents the border line formatting.
    /// </summary>
    public class BorderLineFormatting
    {
       /// <summary>
       /// Gets or sets the border color.
       /// </summary>
       /// <value>
       /// The color value.
       /// </value>
       [JsonProperty("color")]
       public int? Color { get; set; }

       /// <summary>
       /// Gets or sets the border's color index.
       /// </summary>
       /// <value>
       /// Colour index corresponding to an index that corresponds to a color in the active color palette, or a constant from the ColorIndex enumeration, or RGB with ColorConverter.WindowsToOleColor applied, blackWhiteNoneOrAutomatic structure.
       /// </value>
       [JsonProperty("colorIndex")]
       public object? ColorIndex { get; set; }

       /// <summary>
       /// Gets or sets the line style of the border.
       /// </summary>
       /// <value>
       /// Microsoft.Office.Interop.Excel.XlLineStyle.
       /// </value>
       [JsonProperty("lineStyle")]
       public object? LineStyle { get; set; }

       /// <summary>
       /// Gets or sets the line weight of the border.
       /// </summary>
       /// <value>
       /// Microsoft.Office.Interop.Excel.XlBorderWeight.
       /// </value>
       [JsonProperty("weight")]
       public object? Weight { get; set; }

       /// <summary>
       /// Gets or sets the tint and shade of the border.
       /// </summary>
       /// <value>
       /// Double between (-1) and 1.
       /// </value>
       [JsonProperty("tintAndShade")]
       public double? TintAndShade { get; set; }
    }

    /// <summary>
    /// Represents an error that occurred during formatting application.
    /// </summary>
    public class FormattingApplicationError
    {
       /// <summary>
       /// Gets or sets the zero-based index of the application that failed.
       /// </summary>
       public int ApplicationIndex { get; set; }

       /// <summary>
       /// Gets or sets the error message describing what went wrong.
       /// </summary>
       public string? ErrorMessage { get; set; }

       /// <summary>
       /// Gets or sets the range address that the error relates to.
       /// </summary>
       public string? RangeAddress { get; set; }
    }

    /// <summary>
    /// Represents the border formatting for a range.
    /// </summary>
    public class RangeBorderFormatting
    {
       /// <summary>
       /// Gets or sets the diagonal down border formatting.
       /// </summary>
       [JsonProperty("diagonalDown")]
       public BorderLineFormatting? DiagonalDown { get; set; }

       /// <summary>
       /// Gets or sets the diagonal up border formatting.
       /// </summary>
       [JsonProperty("diagonalUp")]
       public BorderLineFormatting? DiagonalUp { get; set; }

       /// <summary>
       /// Gets or sets the bottom edge border formatting.
       /// </summary>
       [JsonProperty("edgeBottom")]
       public BorderLineFormatting? EdgeBottom { get; set; }

       /// <summary>
       /// Gets or sets the left edge border formatting.
       /// </summary>
       [JsonProperty("edgeLeft")]
       public BorderLineFormatting? EdgeLeft { get; set; }

       /// <summary>
       /// Gets or sets the right edge border formatting.
       /// </summary>
       [JsonProperty("edgeRight")]
       public BorderLineFormatting? EdgeRight { get; set; }

       /// <summary>
       /// Gets or sets the top edge border formatting.
       /// </summary>
       [JsonProperty("edgeTop")]
       public BorderLineFormatting? EdgeTop { get; set; }

       /// <summary>
       /// Gets or sets the inside horizontal border formatting.
       /// </summary>
       [JsonProperty("insideHorizontal")]
       public BorderLineFormatting? InsideHorizontal { get; set; }

       /// <summary>
       /// Gets or sets the inside vertical border formatting.
       /// </summary>
       [JsonProperty("insideVertical")]
       public BorderLineFormatting? InsideVertical { get; set; }
    }

    /// <summary>
    /// Represents the font formatting properties for a range.
    /// </summary>
    public class RangeFontFormatting
    {
       /// <summary>
       /// Gets or sets whether the font is bold.
       /// </summary>
       [JsonProperty("bold")]
       public bool? Bold { get; set; }

       /// <summary>
       /// Gets or sets the font color.
       /// </summary>
       [JsonProperty("color")]
       public int? Color { get; set; }

       /// <summary>
       /// Gets or sets the color index for the font.
       /// </summary>
       [JsonProperty("colorIndex")]
       public object? ColorIndex { get; set; }

       /// <summary>
       /// Gets or sets whether the font is italic.
       /// </summary>
       [JsonProperty("italic")]
       public bool? Italic { get; set; }

       /// <summary>
       /// Gets or sets the font size.
       /// </summary>
       [JsonProperty("size")]
       public double? Size { get; set; }

       /// <summary>
       /// Gets or sets the font name/family.
       /// </summary>
       [JsonProperty("name")]
       public string? Name { get; set; }

       /// <summary>
       /// Gets or sets whether the font has strikethrough formatting.
       /// </summary>
       [JsonProperty("strikethrough")]
       public bool? Strikethrough { get; set; }

       /// <summary>
       /// Gets or sets whether the font is subscript.
       /// </summary>
       [JsonProperty("subscript")]
       public bool? Subscript { get; set; }

       /// <summary>
       /// Gets or sets whether the font is superscript.
       /// </summary>
       [JsonProperty("superscript")]
       public bool? Superscript { get; set; }

       /// <summary>
       /// Gets or sets the underline style for the font.
       /// </summary>
       [JsonProperty("underline")]
       public object? Underline { get; set; }

       /// <summary>
       /// Gets or sets the theme color for the font.
       /// </summary>
       [JsonProperty("themeColor")]
       public object? ThemeColor { get; set; }

       /// <summary>
       /// Gets or sets the theme font for the font.
       /// </summary>
       [JsonProperty("themeFont")]
       public object? ThemeFont { get; set; }

       /// <summary>
       /// Gets or sets the tint and shade for the font.
       /// </summary>
       [JsonProperty("tintAndShade")]
       public double? TintAndShade { get; set; }
    }

    /// <summary>
    /// Represents the response from applying formatting to multiple ranges.
    /// </summary>
    public class RangeFormatApplicationResponse
    {
       /// <summary>
       /// Gets or sets the list of errors that occurred during formatting application.
       /// </summary>
       [JsonProperty("errors")]
       public List<FormattingApplicationError>? Errors { get; set; }
    }

    /// <summary>
    /// Represents a formatting application request for a specific range.
    /// </summary>
    public class RangeFormatApplication
    {
       /// <summary>
       /// Gets or sets the range reference (address and optional worksheet name).
       /// </summary>
       [JsonProperty("range")]
       public RangeReferenceAddress? Range { get; set; }

       /// <summary>
       /// Gets or sets the formatting to apply to the range.
       /// </summary>
       [JsonProperty("formatting")]
       public RangeFormatting? Formatting { get; set; }
    }

    /// <summary>
    /// Represents the complete formatting options for a range.
    /// </summary>
    public class RangeFormatting
    {
       /// <summary>
       /// Gets or sets the fill color of the range.
       /// </summary>
       [JsonProperty("fillColor")]
       public int? FillColor { get; set; }

       /// <summary>
       /// Gets or sets the interior (cell background) formatting.
       /// </summary>
       [JsonProperty("interior")]
       public RangeInteriorFormatting? Interior { get; set; }

       /// <summary>
       /// Gets or sets the font formatting.
       /// </summary>
       [JsonProperty("font")]
       public RangeFontFormatting? Font { get; set; }

       /// <summary>
       /// Gets or sets the border formatting.
       /// </summary>
       [JsonProperty("borders")]
       public RangeBorderFormatting? Borders { get; set; }

       /// <summary>
       /// Gets or sets the horizontal alignment of cell contents.
       /// Can be a string ("left", "center", "right", "fill", "justify", "centerAcrossSelection", "distributed") 
       /// or the corresponding XlHAlign enum value.
       /// </summary>
       [JsonProperty("horizontalAlignment")]
       public object? HorizontalAlignment { get; set; }

       /// <summary>
       /// Gets or sets the vertical alignment of cell contents.
       /// Can be a string ("top", "center", "bottom", "justify", "distributed") 
       /// or the corresponding XlVAlign enum value.
       /// </summary>
       [JsonProperty("verticalAlignment")]
       public object? VerticalAlignment { get; set; }

       /// <summary>
       /// Gets or sets the orientation of text in the cells.
       /// Can be a string ("up", "down", "downward", "upward", "vertical", "horizontal", "angleDown", "angleUp") 
       /// or the corresponding XlOrientation enum value.
       /// </summary>
       [JsonProperty("orientation")]
       public object? Orientation { get; set; }

       /// <summary>
       /// Gets or sets the indent level for text.
       /// </summary>
       [JsonProperty("indentLevel")]
       public int? IndentLevel { get; set; }

       /// <summary>
       /// Gets or sets a value indicating whether text is wrapped to fit in the cell.
       /// </summary>
       [JsonProperty("wrapText")]
       public bool? WrapText { get; set; }

       /// <summary>
       /// Gets or sets a value indicating whether text is shrunken to fit the column width.
       /// </summary>
       [JsonProperty("shrinkToFit")]
       public bool? ShrinkToFit { get; set; }

       /// <summary>
       /// Gets or sets the height of the rows.
       /// </summary>
       [JsonProperty("rowHeight")]
       public double? RowHeight { get; set; }

       /// <summary>
       /// Gets or sets the width of the columns.
       /// </summary>
       [JsonProperty("columnWidth")]
       public double? ColumnWidth { get; set; }

       /// <summary>
       /// Gets or sets the number format using US English conventions.
       /// </summary>
       [JsonProperty("numberFormat")]
       public string? NumberFormat { get; set; }

       /// <summary>
       /// Gets or sets the number format using the user's locale conventions.
       /// </summary>
       [JsonProperty("numberFormatLocal")]
       public string? NumberFormatLocal { get; set; }

       /// <summary>
       /// Gets or sets a value indicating whether the rows are hidden.
       /// </summary>
       [JsonProperty("rowHidden")]
       public bool? RowHidden { get; set; }

       /// <summary>
       /// Gets or sets a value indicating whether the columns are hidden.
       /// </summary>
       [JsonProperty("columnHidden")]
       public bool? ColumnHidden { get; set; }

       /// <summary>
       /// Gets or sets a value indicating whether the cells are locked.
       /// </summary>
       [JsonProperty("locked")]
       public bool? Locked { get; set; }

       /// <summary>
       /// Gets or sets the style name to apply.
       /// </summary>
       [JsonProperty("styleName")]
       public string? StyleName { get; set; }
    }

    /// <summary>
    /// Represents a color stop in a gradient.
    /// </summary>
    public class InteriorGradientColorStop
    {
       /// <summary>
       /// Gets or sets the position in a gradient fill.
       /// </summary>
       /// <value>Specified as 0.0f (start of gradient) to 1.0f (end of gradient)</value>
       [JsonProperty("position")]
       public double? Position { get; set; }

       /// <summary>
       /// Gets or sets the RGB color of the color stop.
       /// </summary>
       [JsonProperty("color")]
       public int? Color { get; set; }

       /// <summary>
       /// Gets or sets the tint (lighter) or shade (darker) of the color stop.
       /// </summary>
       [JsonProperty("tintAndShade")]
       public double? TintAndShade { get; set; }

       /// <summary>
       /// Gets or sets the XlThemeColor enumeration value for the color stop.
       /// </summary>
       /// <value>XlThemeColor values (xlThemeColorDark1 mapped as 0 to xlNotThemeColor mapped as 13)</value>
       [JsonProperty("themeColor")]
       public int? ThemeColor { get; set; }
    }

    /// <summary>
    /// Represents linear gradient interior formatting.
    /// </summary>
    public class InteriorLinearGradientFormatting
    {
       /// <summary>
       /// Gets or sets the gradient angle in degrees.
       /// </summary>
       /// <value>Specified in degrees - 90 degrees would be 90 in this case. A gradient fill goes from lighter to darker.</value>
       [JsonProperty("degree")]
       public double? Degree { get; set; }

       /// <summary>
       /// Gets or sets the color stops for the gradient.
       /// </summary>
       [JsonProperty("colorStops")]
       public List<InteriorGradientColorStop>? ColorStops { get; set; }
    }

    /// <summary>
    /// Represents rectangular gradient interior formatting.
    /// </summary>
    public class InteriorRectangularGradientFormatting
    {
       /// <summary>
       /// Gets or sets the left edge of the rectangular gradient.
       /// </summary>
       /// <value>Specified as 0.0f (left fill area) to 1.0f (right fill area)</value>
       [JsonProperty("rectangleLeft")]
       public double? RectangleLeft { get; set; }

       /// <summary>
       /// Gets or sets the right edge of the rectangular gradient.
       /// </summary>
       /// <value>Specified as 0.0f (left fill area) to 1.0f (right fill area)</value>
       [JsonProperty("rectangleRight")]
       public double? RectangleRight { get; set; }

       /// <summary>
       /// Gets or sets the top edge of the rectangular gradient.
       /// </summary>
       /// <value>Specified as 0.0f (top) to 1.0f (bottom)</value>
       [JsonProperty("rectangleTop")]
       public double? RectangleTop { get; set; }

       /// <summary>
       /// Gets or sets the bottom edge of the rectangular gradient.
       /// </summary>
       /// <value>Specified as 0.0f (top) to 1.0f (bottom)</value>
       [JsonProperty("rectangleBottom")]
       public double? RectangleBottom { get; set; }

       /// <summary>
       /// Gets or sets the color stops for the gradient.
       /// </summary>
       [JsonProperty("colorStops")]
       public List<InteriorGradientColorStop>? ColorStops { get; set; }
    }

    /// <summary>
    /// Represents the interior formatting properties for a range (cell background and fill).
    /// </summary>
    public class RangeInteriorFormatting
    {
       /// <summary>
       /// Gets or sets the interior color.
       /// </summary>
       [JsonProperty("color")]
       public int? Color { get; set; }

       /// <summary>
       /// Gets or sets the color index for the interior.
       /// </summary>
       [JsonProperty("colorIndex")]
       public object? ColorIndex { get; set; }

       /// <summary>
       /// Gets or sets the interior pattern.
       /// </summary>
       [JsonProperty("pattern")]
       public object? Pattern { get; set; }

       /// <summary>
       /// Gets or sets the pattern color.
       /// </summary>
       [JsonProperty("patternColor")]
       public int? PatternColor { get; set; }

       /// <summary>
       /// Gets or sets the color index for the pattern.
       /// </summary>
       [JsonProperty("patternColorIndex")]
       public object? PatternColorIndex { get; set; }

       /// <summary>
       /// Gets or sets the tint (lighter) or shade (darker) of the interior color.
       /// </summary>
       /// <value>Double between (-1.0) and 1.0</value>
       [JsonProperty("tintAndShade")]
       public double? TintAndShade { get; set; }

       /// <summary>
       /// Gets or sets the theme color for the interior.
       /// </summary>
       /// <value>XlThemeColor enumeration value (xlThemeColorDark1 mapped as 0 to xlNotThemeColor mapped as 13) or System.Drawing.Color</value>
       [JsonProperty("themeColor")]
       public object? ThemeColor { get; set; }

       /// <summary>
       /// Gets or sets the tint (lighter) or shade (darker) of the pattern color.
       /// </summary>
       /// <value>Double between (-1.0) and 1.0</value>
       [JsonProperty("patternTintAndShade")]
       public double? PatternTintAndShade { get; set; }

       /// <summary>
       /// Gets or sets the theme color for the pattern.
       /// </summary>
       /// <value>XlThemeColor enumeration value (xlThemeColorDark1 mapped as 0 to xlNotThemeColor mapped as 13) or System.Drawing.Color</value>
       [JsonProperty("patternThemeColor")]
       public object? PatternThemeColor { get; set; }

       /// <summary>
       /// Gets or sets the linear gradient formatting for the interior.
       /// </summary>
       [JsonProperty("linearGradient")]
       public InteriorLinearGradientFormatting? LinearGradient { get; set; }

       /// <summary>
       /// Gets or sets the rectangular gradient formatting for the interior.
       /// </summary>
       [JsonProperty("rectangularGradient")]
       public InteriorRectangularGradientFormatting? RectangularGradient { get; set; }
    }
}

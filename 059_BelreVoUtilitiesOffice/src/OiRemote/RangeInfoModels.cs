using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Attribute for indicating which group a property based member should be added to
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = true)]
    internal class PropertyGroupAttribute : Attribute
    {
        /// <summary>
        /// The group that the attribute represents
        /// </summary>
        public RangePropertyTypes GroupName { get; }

        /// <summary>
        /// Creates a new PropertyGroupAttribute
        /// </summary>
        /// <param name="groupName">The group name the attribute represents</param>
        public PropertyGroupAttribute(RangePropertyTypes groupName)
        {
            GroupName = groupName;
        }
    }

    /// <summary>
    /// A static class containing a mapping of group names to lists of names of fields or properties
    /// </summary>
    internal static class RangeInfoPropertyGroups
    {
        /// <summary>
        /// Builds a mapping of group names to a list of field (or property) names
        /// </summary>
        /// <returns>A dictionary of all group names to a list of all field (or property) names in that group</returns>
        private static Dictionary<RangePropertyTypes, List<string>> BuildGroupMap()
        {
            // Only public static fields of RangeInfoProperties are considered. Instance fields and
            // properties are never added, whatever attributes they carry.
            var dict = new Dictionary<RangePropertyTypes, List<string>>();
            // UNGROUPED is created up front so the Add below always finds its list. It is present
            // in the map even when every field has a group.
            dict[RangePropertyTypes.UNGROUPED] = new List<string>();

            // Get each of the field names that go inside of the RangeInfoProperties with the PropertyGroupAttribute attached
            // Add each of the names of the fields found inside of the correct mappings
            foreach (var field in typeof(RangeInfoProperties).GetFields(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static))
            {
                // A field can carry several PropertyGroupAttribute instances because AllowMultiple
                // is true. It is then listed under each of those groups.
                var attr = (PropertyGroupAttribute[])field.GetCustomAttributes(typeof(PropertyGroupAttribute), false);
                // Check to see if the current field doesn't have a PropertyGroupAttribute 
                // If none found, add UngroupedRangeProperties
                // Else, add each PropertyGroupAttribute mapped to correct group
                if (attr.Length == 0)
                {
                    // A field without any group attribute goes only into UNGROUPED and skips the
                    // group loop.
                    dict[RangePropertyTypes.UNGROUPED].Add(field.Name);
                    continue;
                }

                // The same field name can therefore appear in more than one group list. Only the
                // lists of the groups named on the field receive it.
                foreach (PropertyGroupAttribute at in attr)
                {
                    // Other groups are created lazily, so a group that no field names has no key
                    // in the map. Callers reading GroupMap must allow for a missing key.
                    if (!dict.ContainsKey(at.GroupName)) // Check whether the group name exists yet. Create if it doesn't.
                    {
                        dict[at.GroupName] = new List<string>();
                    }

                    // Add current field that was found to have the PropertyGroupAttribute attached
                    // to current PropertyGroupAttribute's group
                    dict[at.GroupName].Add(field.Name);
                }
            }
            // Within each list, names follow the order in which reflection returned the fields,
            // and that order is not guaranteed.
            return dict;
        }

        /// <summary>
        /// The mapping of group names to fields containing properties for range info
        /// </summary>
        public static readonly Dictionary<RangePropertyTypes, List<string>> GroupMap = BuildGroupMap();
    }

    /// <summary>
    /// Address model of a worksheet
    /// </summary>
    public class RangeReferenceAddress
    {
        /// <summary>
        /// Address of a worksheet
        /// </summary>
        public string Address { get; set; }

        /// <summary>
        /// Reference of the worksheet address
        /// </summary>
        public string ReferenceType { get; set; }

        /// <summary>
        /// Offset of worksheet address
        /// </summary>
        public CellOffset Offset { get; set; }

        /// <summary>
        /// Name of the worksheet
        /// </summary>
        public string WorksheetName { get; set; }

        /// <summary>
        /// Name of the workbook
        /// </summary>
        public string WorkbookName { get; set; }

        /// <summary>
        /// Default constructor for RangeReferenceAddress
        /// </summary>
        public RangeReferenceAddress()
        {
           
        }
        /// <summary>
        /// Create a RangeReferenceAddress from a string representing various parts of an Excel range address such as 
        /// [Bond Pricing.xlsm]'Some Worksheet'!$C$35:$E$44
        /// </summary>
        /// <param name="address">A string address</param>
        public RangeReferenceAddress(string address)
        {
            string workbook;
            // The workbook must be stripped before the worksheet. StripWorksheetName relies on the
            // quote that StripWorkbookName puts back in front of the remainder. The address must
            // not be null, because IndexOf on a null string throws.
            address = StripWorkbookName(address, out workbook);
            string worksheet;
            address = StripWorksheetName(address, out worksheet);
            // Empty parts become null, so an address with no workbook or sheet prefix leaves these
            // properties null rather than "".
            WorkbookName = String.IsNullOrEmpty(workbook) ? null : workbook;
            WorksheetName = String.IsNullOrEmpty(worksheet) ? null : worksheet;
            // Only the cell part remains at this point, for example "$C$35:$E$44".
            Address = address;
            // Every address parsed by this constructor is marked "absolute", whatever "$" markers
            // it contains. Offset is never set here and stays null.
            ReferenceType = "absolute";
        }
        /// <summary>
        /// Strips the workbook name from the address (if there is one) and returns the remainder of the address
        /// </summary>
        /// <param name="address">an Excel range address</param>
        /// <param name="workbook">will receive the name of the workbook </param>
        /// <returns>the address without the workbook name</returns>
        private static string StripWorkbookName(string address, out string workbook)
        {
            workbook = "";
            // The first "]" ends the workbook part. When there is none, the address is returned
            // unchanged and the workbook stays empty.
            int pos = address.IndexOf("]");
            if (pos > -1)
            {
                workbook = address.Substring(0, pos);
                address = address.Substring(pos + 1);

                // unquote the workbook name if it is quoted
                if (workbook.StartsWith("'"))
                {
                    // A quoted workbook, as in '[Book.xlsx]Sheet 1'!A1, splits at "]" into
                    // "'[Book.xlsx" and "Sheet 1'!A1". The leading quote belongs to the whole
                    // book-and-sheet prefix, so it moves from the workbook part back onto the
                    // remainder. That leaves "'Sheet 1'!A1", which StripWorksheetName can then
                    // unquote like any other quoted sheet.
                    workbook = workbook.Substring(1);
                    address = "'" + address;
                }

                // After the quote is handled, the workbook part starts with "[", as in
                // "[Book.xlsx". Removing that one character leaves "Book.xlsx". The doubled-quote
                // decoding happens only inside this branch, so a name without "[" keeps any "''"
                // as it is.
                int posB = workbook.IndexOf("[");
                if (posB > -1)
                {
                    // strip the [ from the workbook
                    workbook = workbook.Remove(posB, 1);
                    // unencode single quotes
                    workbook = workbook.Replace("''", "'");
                }
            }
            return address;
        }
        /// <summary>
        /// Strips the worksheet name from the address (if there is one) and returns the remainder of the address
        /// </summary>
        /// <param name="address">an Excel range address</param>
        /// <param name="worksheet">will receive the name of the worksheet </param>
        /// <returns>the address without the worksheet name</returns>
        private static string StripWorksheetName(string address, out string worksheet)
        {
            worksheet = "";
            // LastIndexOf splits at the final "!", so a "!" inside a quoted sheet name stays with
            // the worksheet part. For 'Some Worksheet'!$C$35:$E$44 this gives "'Some Worksheet'"
            // and "$C$35:$E$44".
            int pos = address.LastIndexOf("!");
            if (pos > -1)
            {
                worksheet = address.Substring(0, pos);
                address = address.Substring(pos + 1);
                // unquote if quoted
                if (worksheet.StartsWith("'"))
                {
                    // This drops the first and last characters on the assumption that a name
                    // starting with a quote also ends with one. For example, "'Some Worksheet'"
                    // becomes "Some Worksheet".
                    worksheet = worksheet.Substring(1, worksheet.Length - 2);
                }
                // unencode single quotes
                worksheet = worksheet.Replace("''", "'");
            }
            return address;
        }
    }
    /// <summary>
    /// An offset used by a worksheet address
    /// </summary>
    public sealed class CellOffset
    {
        /// <summary>
        /// Offset up a certain amount
        /// </summary>
        public int Top { get; set; }

        /// <summary>
        /// Offset down a certain amount
        /// </summary>
        public int Bottom { get; set; }

        /// <summary>
        /// Offset left a certain amount
        /// </summary>
        public int Left { get; set; }

        /// <summary>
        /// Offset right a certain amount
        /// </summary>
        public int Right { get; set; }

        /// <summary>
        /// Default constructor for CellOffset
        /// </summary>
        public CellOffset()
        {
        }
    }

    #region Range Interior and Font Info Models
    /// <summary>
    /// Color Stop model used by RangeInfo gradient information.
    /// </summary>
    public sealed class GradientColorStop
    {
        /// <summary>
        /// Gets or sets the position where this cell ends.
        /// </summary>
        [JsonProperty("position")]
        public double? Position { get; set; }

        /// <summary>
        /// Gets or sets the color of the cell.
        /// </summary>
        [JsonProperty("color")]
        public int? Color { get; set; }

        /// <summary>
        /// Gets or sets the tint and shade.
        /// </summary>
        [JsonProperty("tintAndShade")]
        public double? TintAndShade { get; set; }

        /// <summary>
        /// Gets or sets the color of the cell theme.
        /// </summary>
        [JsonProperty("themeColor")]
        public string ThemeColor { get; set; }

        /// <summary>
        /// Default contructor for GradientColorStop.
        /// </summary>
        public GradientColorStop()
        {
        }
    }
    /// <summary>
    /// Linear gradient color stop model used by RangeInfo gradient information.
    /// </summary>
    public sealed class LinearGradientInfo
    {
        /// <summary>
        /// Gets or sets the angle to fill this linear gradient color stop with.
        /// </summary>
        [JsonProperty("degree")]
        public double? Degree { get; set; }

        /// <summary>
        /// Gets or sets the color stop gradients that make up the linear gradient color stop model
        /// </summary>
        [JsonProperty("colorStops")]
        public List<GradientColorStop> ColorStops { get; set; }

        /// <summary>
        /// Default contructor for LinearGradientInfo.
        /// </summary>
        public LinearGradientInfo()
        {
        }
    }
    /// <summary>
    /// Rectangular gradient color stop model used by RangeInfo gradient information.
    /// </summary>
    public sealed class RectangularGradientInfo
    {
        /// <summary>
        /// Gets or sets the gradient left limit.
        /// </summary>
        [JsonProperty("rectangleLeft")]
        public double? RectangleLeft { get; set; }

        /// <summary>
        /// Gets or sets the gradient right limit.
        /// </summary>
        [JsonProperty("rectangleRight")]
        public double? RectangleRight { get; set; }

        /// <summary>
        /// Gets or sets the gradient top limit.
        /// </summary>
        [JsonProperty("rectangleTop")]
        public double? RectangleTop { get; set; }

        /// <summary>
        /// Gets or sets the gradient bottom limit.
        /// </summary>
        [JsonProperty("rectangleBottom")]
        public double? RectangleBottom { get; set; }

        /// <summary>
        /// Gets or sets the color stop gradients that make up the gradient model.
        /// </summary>
        [JsonProperty("colorStops")]
        public List<GradientColorStop> ColorStops { get; set; }

        /// <summary>
        /// Default contructor for RectangularGradientInfo.
        /// </summary>
        public RectangularGradientInfo()
        {

        }
    }
    /// <summary>
    /// Model for range's interior and font properties
    /// </summary>
    public sealed class InteriorInfo
    {
        /// <summary>
        /// Gets or sets the color of the interior
        /// </summary>
        [JsonProperty("color")]
        public int? Color { get; set; }

        /// <summary>
        /// Gets or sets the color index of the interior
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("colorIndex")]
        public string ColorIndex { get; set; }
     
        /// <summary>
        /// Gets or sets the pattern of the interior
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("pattern")]
        public string Pattern { get; set; }
    
        /// <summary>
        /// Gets or sets the color of the pattern behind the interior
        /// </summary>
        [JsonProperty("patternColor")]
        public int? PatternColor { get; set; }
 
        /// <summary>
        /// Gets or sets the pattern'sd color index
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("patternColorIndex")]
        public string PatternColorIndex { get; set; }
    
        /// <summary>
        /// Gets or sets the color's tint and shade as a double
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("tintAndShade")]
        public double? TintAndShade { get; set; }
    
        /// <summary>
        /// Gets or sets the theme color of the interior as a string
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("themeColor")]
        public string ThemeColor { get; set; }
    
        /// <summary>
        /// Gets or sets the pattern's tint and shade as a double
        /// 
        /// WARNING: permissions for modifying this property are limited. See 
        /// SpreadsheetPermissions::ModifyProperty for more information
        /// </summary>
        [JsonProperty("patternTintAndShade")]
        public double? PatternTintAndShade { get; set; }

        /// <summary>
        /// Gets or sets the pattern's theme color of the interior as a string
        /// </summary>
        [JsonProperty("patternThemeColor")]
        public string PatternThemeColor { get; set; }

        /// <summary>
        /// Gets or sets the linear gradient.
        /// </summary>
        [JsonProperty("linearGradient")]
        public LinearGradientInfo LinearGradient { get; set; }

        /// <summary>
        /// Gets or sets the rectangular gradient.
        /// </summary>
        [JsonProperty("rectangularGradient")]
        public RectangularGradientInfo RectangularGradient { get; set; }

        /// <summary>
        /// Default contructor for InteriorInfo
        /// </summary>
        public InteriorInfo()
        {
            
        }
    }

    /// <summary>
    /// Model for range's font properties.
    /// </summary>
    public sealed class FontInfo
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
        /// Gets or sets the index of the font's color.
        /// </summary>
        [JsonProperty("colorIndex")]
        public string ColorIndex { get; set; }

        /// <summary>
        /// Gets or sets the style of the font.
        /// </summary>
        [JsonProperty("fontStyle")]
        public string FontStyle { get; set; }

        /// <summary>
        /// Gets or sets whether the font is italic.
        /// </summary>
        [JsonProperty("italic")]
        public bool? Italic { get; set; }

        /// <summary>
        /// Gets or sets the name of the font.
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the font size.
        /// </summary>
        [JsonProperty("size")]
        public double? Size { get; set; }

        /// <summary>
        /// Gets or sets whether the font has a horizontal line
        /// through it.
        /// </summary>
        [JsonProperty("strikethrough")]
        public bool? Strikethrough { get; set; }

        /// <summary>
        /// Gets or sets whether the font is written in subscript.
        /// </summary>
        [JsonProperty("subscript")]
        public bool? Subscript { get; set; }

        /// <summary>
        /// Gets or sets whether the font is written in superscript.
        /// </summary>
        [JsonProperty("superscript")]
        public bool? Superscript { get; set; }

        /// <summary>
        /// Gets or sets the font's color theme.
        /// </summary>
        [JsonProperty("themeColor")]
        public string ThemeColor { get; set; }

        /// <summary>
        /// Gets or sets the theme font name.
        /// </summary>
        [JsonProperty("themeFont")]
        public string ThemeFont { get; set; }

        /// <summary>
        /// Gets or sets the tint and shad.
        /// </summary>
        [JsonProperty("tintAndShade")]
        public double? TintAndShade { get; set; }

        /// <summary>
        /// Gets or sets the underline style.
        /// </summary>
        [JsonProperty("underline")]
        public string Underline { get; set; }

        /// <summary>
        /// Default contructor for FontInfo.
        /// </summary>
        public FontInfo()
        {
        }
    }

    /// <summary>
    /// Border Information model used by RangeInfo.
    /// </summary>
    public sealed class BorderInfo
    {
        /// <summary>
        /// Gets or sets the color of the border.
        /// </summary>
        [JsonProperty("color")]
        public int? Color { get; set; }

        /// <summary>
        /// Gets or sets the index of the border color.
        /// </summary>
        [JsonProperty("colorIndex")]
        public string ColorIndex { get; set; }

        /// <summary>
        /// Gets or sets the line style of the border.
        /// </summary>
        [JsonProperty("lineStyle")]
        public string LineStyle { get; set; }

        /// <summary>
        /// Gets or sets the weight of the border.
        /// </summary>
        [JsonProperty("weight")]
        public string Weight { get; set; }

        /// <summary>
        /// Gets or sets the border color's tint and shade.
        /// </summary>
        [JsonProperty("tintAndShade")]
        public double? TintAndShade { get; set; }

        /// <summary>
        /// Default constructor for BorderInfo.
        /// </summary>
        public BorderInfo()
        {
        }
    }

    /// <summary>
    /// Validation Information model used by RangeInfo.
    /// </summary>
    public sealed class ValidationInfo
    {
        /// <summary>
        /// Gets or sets the validation established to alert different values.
        /// </summary>
        [JsonProperty("alertStyle")]
        public string AlertStyle { get; set; }

        /// <summary>
        /// Gets or sets the message to display once data is invalid.
        /// </summary>
        [JsonProperty("errorMessage")]
        public string ErrorMessage { get; set; }

        /// <summary>
        /// Gets or sets the title of the error.
        /// </summary>
        [JsonProperty("errorTitle")]
        public string ErrorTitle { get; set; }

        /// <summary>
        /// Gets or sets the first criteria used use to validate the cell.
        /// </summary>
        [JsonProperty("formula1")]
        public string Formula1 { get; set; }

        /// <summary>
        /// Gets or sets the second criteria used to validate the cell, if required.
        /// </summary>
        [JsonProperty("formula2")]
        public string Formula2 { get; set; }

        /// <summary>
        /// Gets or sets whether or not to validate an empty or blank value.
        /// </summary>
        [JsonProperty("ignoreBlank")]
        public bool? IgnoreBlank { get; set; }

        /// <summary>
        /// Gets or sets whether to display drop down list of valid entries in the cell.
        /// </summary>
        [JsonProperty("inCellDropdown")]
        public bool? InCellDropdown { get; set; }

        /// <summary>
        /// Gets or sets the message to alert users of the data entry requirements when cell is selected.
        /// </summary>
        [JsonProperty("inputMessage")]
        public string InputMessage { get; set; }

        /// <summary>
        /// Gets or sets the title for the input message.
        /// </summary>
        [JsonProperty("inputTitle")]
        public string InputTitle { get; set; }

        /// <summary>
        /// Gets or sets the operator if more than one validation criteria are used.
        /// </summary>
        [JsonProperty("operator")]
        public string Operator { get; set; }

        /// <summary>
        /// Gets or sets whether to show the error criteria warning if a invalid value is entered.
        /// </summary>
        [JsonProperty("showError")]
        public bool? ShowError { get; set; }

        /// <summary>
        /// Gets or sets whether to show the input message when the cell is selected.
        /// </summary>
        [JsonProperty("showInput")]
        public bool? ShowInput { get; set; }

        /// <summary>
        /// Gets or sets the criteria used to validate a cell range.
        /// </summary>
        [JsonProperty("type")]
        public string Type { get; set; }

        /// <summary>
        /// Gets or sets whether or not the validation is applied to that cell.
        /// </summary>
        [JsonProperty("value")]
        public bool? Value { get; set; }

        /// <summary>
        /// Default constructor for ValidationInfo.
        /// </summary>
        public ValidationInfo()
        {
        }
    }
    #endregion
}

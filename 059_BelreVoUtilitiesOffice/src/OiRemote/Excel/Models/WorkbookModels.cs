/*
 * Option enums for workbook operations such as clearing, deleting, inserting, sorting, freezing
 * panes and sheet visibility. Only ChartObjectType carries StringEnumConverter, so it alone is
 * written to JSON as its name here; the others have no converter attribute and start at zero.
 */
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public enum CellPropertyType
    {
        Text,
        Formula,
        Value
    }

    [JsonConverter(typeof(Newtonsoft.Json.Converters.StringEnumConverter))]
    public enum ChartObjectType
    {
        Chart,
        OLEObject
    }

    public enum ClearType
    {
        Comments,
        Contents,
        Formats,
        Hyperlinks,
        Notes,
        Outline,
        /// <summary>
        /// All is the last member, value 6, so an unset ClearType is Comments, not All.
        /// </summary>
        All
    }

    public enum DeleteRangeShiftOption
    {
        ShiftLeft,
        ShiftUp,
        EntireRow,
        EntireColumn
    }

    public enum FreezePaneMode
    {
        Freeze,
        Unfreeze
    }

    /// <summary>
    /// EntireRow and EntireColumn have the values 2 and 3 here, as in DeleteRangeShiftOption, but
    /// the shift members differ: ShiftRight and ShiftLeft are both 0.
    /// </summary>
    public enum InsertRangeShiftOption
    {
        ShiftRight,
        ShiftDown,
        EntireRow,
        EntireColumn
    }

    public enum LinkTypes
    {
        Excel,
        Ole
    }

    public enum SortDataOption
    {
        Normal,
        TextAsNumbers
    }

    public enum SortHeader
    {
        Guess,
        Yes,
        No
    }

    public enum SortMethod
    {
        PinYin,
        Stroke
    }

    public enum SortOrder
    {
        Ascending,
        Descending
    }

    public enum SortOrientation
    {
        TopToBottom,
        LeftToRight
    }

    public enum WorksheetVisibility
    {
        Visible,
        Hidden,
        VeryHidden
    }
}

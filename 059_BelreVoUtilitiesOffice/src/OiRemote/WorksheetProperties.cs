/*
 * Worksheet property names, and a choice between Before and After for placement relative to
 * another sheet.
 */
namespace BelreVo.Utilities.Office.OiRemote
{
    public enum SheetProperties
    {
        UsedRange,
        Visibility,
        IsProtected,
        IsReferenced,
    }

    public enum WorksheetLocation
    {
        Before,
        After
    }
}

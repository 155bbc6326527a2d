/*
 * Three input kinds for a reference value, RawText being zero and the default.
 */
namespace BelreVo.Utilities.Office.ReferenceManagerFlyout
{
    public enum ReferenceValueInputTypes
    {
        RawText,
        Typeahead,
        List
    }
}

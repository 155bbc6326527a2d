/*
 * Chooses whether a paragraph operation targets all paragraphs or listed indices.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum ParagraphOpTargetType
    {
        all,
        indices
    }
}

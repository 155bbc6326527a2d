/*
 * Lists the vertical alignments of a table cell: top, middle or bottom.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum TableCellVerticalAlignment
    {
        top,
        middle,
        bottom
    }
}

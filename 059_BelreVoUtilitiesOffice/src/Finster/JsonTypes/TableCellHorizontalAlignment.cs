/*
 * Lists the horizontal alignments of a table cell: left through distributed.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum TableCellHorizontalAlignment
    {
        left,
        center,
        right,
        justify,
        distributed
    }
}

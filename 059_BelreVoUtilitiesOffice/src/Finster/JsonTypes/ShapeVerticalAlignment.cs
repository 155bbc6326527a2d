/*
 * Lists the vertical alignments of shape content: top, middle or bottom.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum ShapeVerticalAlignment
    {
        top,
        middle,
        bottom
    }
}

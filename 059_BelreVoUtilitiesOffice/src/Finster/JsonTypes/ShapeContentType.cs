/*
 * Lists the kinds of shape content, with unknown for any content that fits no other kind.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum ShapeContentType
    {
        textBox,
        image,
        geometricShape,
        chart,
        table,
        line,
        group,
        unknown
    }
}

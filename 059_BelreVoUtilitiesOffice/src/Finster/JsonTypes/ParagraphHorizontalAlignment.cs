/*
 * Lists the horizontal alignment options for a paragraph, from left to Thai distributed.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum ParagraphHorizontalAlignment
    {
        Left,
        Center,
        Right,
        Justify,
        JustifyLow,
        Distributed,
        ThaiDistributed
    }
}

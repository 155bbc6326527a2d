/*
 * Texture anchor positions: the nine grid positions run from TopLeft at 1 to BottomRight at 9,
 * between Mixed at 0 and Unknown at 10.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// FillFormat.TextureAlignment.
    /// </summary>
    public enum TextureAlignment
    {
        Mixed,
        TopLeft,
        Top,
        TopRight,
        Left,
        Center,
        Right,
        BottomLeft,
        Bottom,
        BottomRight,
        Unknown
    }
}

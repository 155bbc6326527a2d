/*
 * Texture sources; Mixed is 0 and the default, Unknown is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// FillFormat.TextureType.
    /// </summary>
    public enum TextureType
    {
        Mixed,
        Preset,
        UserDefined,
        Unknown
    }
}

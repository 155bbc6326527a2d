/*
 * Names the picture color types with the mso prefix kept; msoPictureMixed is 0 and so the default.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// PictureFormat.ColorType.
    /// </summary>
    public enum PictureColorType
    {
        msoPictureMixed,
        msoPictureAutomatic,
        msoPictureGrayscale,
        msoPictureBlackAndWhite,
        msoPictureWatermark,
        msoPictureColorTypeNone
    }
}

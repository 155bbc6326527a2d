/*
 * Picture adjustments: brightness, contrast, color type, transparency settings and cropping,
 * stored twice, as a nested Crop and as four edge values that nothing here derives from each
 * other.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PictureFormat
{
    public float? Brightness { get; set; }

    public float? Contrast { get; set; }

    public Crop Crop { get; set; }

    public float? CropLeft { get; set; }

    public float? CropTop { get; set; }

    public float? CropRight { get; set; }

    public float? CropBottom { get; set; }

    public PictureColorType? ColorType { get; set; }

    public string TransparencyColor { get; set; }

    public bool? TransparentBackground { get; set; }
}

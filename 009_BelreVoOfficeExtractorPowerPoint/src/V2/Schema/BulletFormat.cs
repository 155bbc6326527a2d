/*
 * Bullet settings for a paragraph, nested inside ParagraphFormat; value fields are nullable, so an
 * unset setting stays null instead of defaulting to zero or false.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class BulletFormat
{
    public int? Character { get; set; }

    public string CharacterString { get; set; }

    public int? Number { get; set; }

    public BulletType? Type { get; set; }

    public bool? UseTextFont { get; set; }

    public bool? UseTextColor { get; set; }

    public int? StartValue { get; set; }

    public float? RelativeSize { get; set; }

    public Font Font { get; set; }

    public NumberedBulletStyle? Style { get; set; }

    public bool? Visible { get; set; }
}

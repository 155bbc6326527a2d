/*
 * Bullet settings as plain nullable properties, so an unset value stays apart from false or zero.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using Enums;

    public class BulletFormat
    {
        public int? Character { get; set; }
        public int? Number { get; set; }
        public BulletType? Type { get; set; }
        public bool? UseTextFont { get; set; }
        public bool? UseTextColor { get; set; }
        public int? StartValue { get; set; }
        public float? RelativeSize { get; set; }
        /// <summary>
        /// Font is a nested reference and may be null even when UseTextFont has a value.
        /// </summary>
        public Font Font { get; set; }
        public NumberedBulletStyle? Style { get; set; }
        public bool? Visible { get; set; }
    }
}

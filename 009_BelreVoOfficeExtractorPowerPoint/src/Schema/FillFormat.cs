/*
 * Fill settings for colors, pattern, texture and gradient in one flat class of nullable values.
 * Type sits beside them, but nothing here limits which group may be set.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    public class FillFormat
    {
        public FillType? Type { get; set; }
        public ColorFormat ForeColor { get; set; }
        public ColorFormat BackColor { get; set; }
        public float? Transparency { get; set; }
        public PatternType? Pattern { get; set; }
        public string TextureName { get; set; }
        public TextureType? TextureType { get; set; }
        public float? TextureOffsetX { get; set; }
        public float? TextureOffsetY { get; set; }
        public TextureAlignment? TextureAlignment { get; set; }
        public float? TextureHorizontalScale { get; set; }
        public float? TextureVerticalScale { get; set; }
        public bool? TextureTile { get; set; }
        public bool? RotateWithShape { get; set; }
        public GradientColorType? GradientColorType { get; set; }
        public GradientStyleType? GradientStyle { get; set; }
        public int? GradientVariant { get; set; }
        public float? GradientAngle { get; set; }
        /// <summary>
        /// GradientStops is a concrete List of stops, each with its own color, position and
        /// transparency; it may be null apart from the other gradient fields.
        /// </summary>
        public List<GradientStop> GradientStops { get; set; }
        public bool? Visible { get; set; }
    }
}

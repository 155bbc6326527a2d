/*
 * Translates the Office interop enumerations that describe a shape fill (fill kind, pattern,
 * gradient style and colour scheme, texture kind and texture alignment) into the extractor's own
 * schema enums. Each method is a stateless switch that turns one interop value into one schema
 * value. The methods share no state, so they can be called in any order. Each mapping is written
 * as an explicit case rather than a cast, so the schema enums' numeric values need not match the
 * interop ones. Every method ends in an Unknown member for any value it has no case for.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>
    /// Static holder with no fields. Every converter here returns a schema value for any input
    /// instead of throwing, so reading an unexpected enum value from a fill never fails here.
    /// </summary>
    internal static class FillEnumConverter
    {
        /// <summary>
        /// Maps each named interop pattern to the schema pattern with the same meaning; for
        /// example, msoPatternDiagonalCross yields PatternType.DiagonalCross. The switch has no
        /// default label, so any input that no case matches falls through to the return after the
        /// switch.
        /// </summary>
        public static PatternType ConvertPatternType(MsoPatternType interopPatternType)
        {
            // The percentage shades come first and the named patterns follow in alphabetical
            // order. Each case returns at once, so the order of the cases has no effect on the
            // result.
            switch (interopPatternType)
            {
                case MsoPatternType.msoPattern5Percent:
                    return PatternType.Pattern5Percent;
                case MsoPatternType.msoPattern10Percent:
                    return PatternType.Pattern10Percent;
                case MsoPatternType.msoPattern20Percent:
                    return PatternType.Pattern20Percent;
                case MsoPatternType.msoPattern25Percent:
                    return PatternType.Pattern25Percent;
                case MsoPatternType.msoPattern30Percent:
                    return PatternType.Pattern30Percent;
                case MsoPatternType.msoPattern40Percent:
                    return PatternType.Pattern40Percent;
                case MsoPatternType.msoPattern50Percent:
                    return PatternType.Pattern50Percent;
                case MsoPatternType.msoPattern60Percent:
                    return PatternType.Pattern60Percent;
                case MsoPatternType.msoPattern70Percent:
                    return PatternType.Pattern70Percent;
                case MsoPatternType.msoPattern75Percent:
                    return PatternType.Pattern75Percent;
                case MsoPatternType.msoPattern80Percent:
                    return PatternType.Pattern80Percent;
                case MsoPatternType.msoPattern90Percent:
                    return PatternType.Pattern90Percent;
                case MsoPatternType.msoPatternCross:
                    return PatternType.Cross;
                case MsoPatternType.msoPatternDarkDownwardDiagonal:
                    return PatternType.DarkDownwardDiagonal;
                case MsoPatternType.msoPatternDarkHorizontal:
                    return PatternType.DarkHorizontal;
                case MsoPatternType.msoPatternDarkUpwardDiagonal:
                    return PatternType.DarkUpwardDiagonal;
                case MsoPatternType.msoPatternDarkVertical:
                    return PatternType.DarkVertical;
                case MsoPatternType.msoPatternDashedDownwardDiagonal:
                    return PatternType.DashedDownwardDiagonal;
                case MsoPatternType.msoPatternDashedHorizontal:
                    return PatternType.DashedHorizontal;
                case MsoPatternType.msoPatternDashedUpwardDiagonal:
                    return PatternType.DashedUpwardDiagonal;
                case MsoPatternType.msoPatternDashedVertical:
                    return PatternType.DashedVertical;
                case MsoPatternType.msoPatternDiagonalBrick:
                    return PatternType.DiagonalBrick;
                case MsoPatternType.msoPatternDiagonalCross:
                    return PatternType.DiagonalCross;
                case MsoPatternType.msoPatternDivot:
                    return PatternType.Divot;
                case MsoPatternType.msoPatternDottedDiamond:
                    return PatternType.DottedDiamond;
                case MsoPatternType.msoPatternDottedGrid:
                    return PatternType.DottedGrid;
                case MsoPatternType.msoPatternDownwardDiagonal:
                    return PatternType.DownwardDiagonal;
                case MsoPatternType.msoPatternHorizontal:
                    return PatternType.Horizontal;
                case MsoPatternType.msoPatternHorizontalBrick:
                    return PatternType.HorizontalBrick;
                case MsoPatternType.msoPatternLargeCheckerBoard:
                    return PatternType.LargeCheckerBoard;
                case MsoPatternType.msoPatternLargeConfetti:
                    return PatternType.LargeConfetti;
                case MsoPatternType.msoPatternLargeGrid:
                    return PatternType.LargeGrid;
                case MsoPatternType.msoPatternLightDownwardDiagonal:
                    return PatternType.LightDownwardDiagonal;
                case MsoPatternType.msoPatternLightHorizontal:
                    return PatternType.LightHorizontal;
                case MsoPatternType.msoPatternLightUpwardDiagonal:
                    return PatternType.LightUpwardDiagonal;
                case MsoPatternType.msoPatternLightVertical:
                    return PatternType.LightVertical;
                // Mixed is kept apart from Unknown, so a caller can tell a pattern that the
                // interop reports as mixed from a value this table does not recognise.
                case MsoPatternType.msoPatternMixed:
                    return PatternType.Mixed;
                case MsoPatternType.msoPatternNarrowHorizontal:
                    return PatternType.NarrowHorizontal;
                case MsoPatternType.msoPatternNarrowVertical:
                    return PatternType.NarrowVertical;
                case MsoPatternType.msoPatternOutlinedDiamond:
                    return PatternType.OutlinedDiamond;
                case MsoPatternType.msoPatternPlaid:
                    return PatternType.Plaid;
                case MsoPatternType.msoPatternShingle:
                    return PatternType.Shingle;
                case MsoPatternType.msoPatternSmallCheckerBoard:
                    // The schema member is spelled SmallCheckerboard, with a lower-case b, unlike
                    // the interop name and unlike LargeCheckerBoard above.
                    return PatternType.SmallCheckerboard;
                case MsoPatternType.msoPatternSmallConfetti:
                    return PatternType.SmallConfetti;
                case MsoPatternType.msoPatternSmallGrid:
                    return PatternType.SmallGrid;
                case MsoPatternType.msoPatternSolidDiamond:
                    return PatternType.SolidDiamond;
                case MsoPatternType.msoPatternSphere:
                    return PatternType.Sphere;
                case MsoPatternType.msoPatternTrellis:
                    return PatternType.Trellis;
                case MsoPatternType.msoPatternUpwardDiagonal:
                    return PatternType.UpwardDiagonal;
                case MsoPatternType.msoPatternVertical:
                    return PatternType.Vertical;
                case MsoPatternType.msoPatternWave:
                    return PatternType.Wave;
                case MsoPatternType.msoPatternWeave:
                    return PatternType.Weave;
                case MsoPatternType.msoPatternWideDownwardDiagonal:
                    return PatternType.WideDownwardDiagonal;
                case MsoPatternType.msoPatternWideUpwardDiagonal:
                    return PatternType.WideUpwardDiagonal;
                case MsoPatternType.msoPatternZigZag:
                    return PatternType.ZigZag;

            }

            // Reached by every interop value without a case above, including an integer cast to
            // MsoPatternType that names no member, so the method never throws.
            return PatternType.Unknown;
        }
        /// <summary>
        /// Gives the same one-to-one mapping for the direction a gradient runs in. Unlike
        /// ConvertPatternType, the fallback here sits in a default label, but the effect is the
        /// same: every unmatched value returns Unknown.
        /// </summary>
        internal static GradientStyleType ConvertGradientStyle(MsoGradientStyle interopGradientStyle)
        {
            switch (interopGradientStyle)
            {
                // The interop Mixed value gets its own schema member instead of being folded into
                // Unknown.
                case MsoGradientStyle.msoGradientMixed:
                    return GradientStyleType.Mixed;
                case MsoGradientStyle.msoGradientHorizontal:
                    return GradientStyleType.Horizontal;
                case MsoGradientStyle.msoGradientVertical:
                    return GradientStyleType.Vertical;
                case MsoGradientStyle.msoGradientDiagonalUp:
                    return GradientStyleType.DiagonalUp;
                case MsoGradientStyle.msoGradientDiagonalDown:
                    return GradientStyleType.DiagonalDown;
                case MsoGradientStyle.msoGradientFromCorner:
                    return GradientStyleType.FromCorner;
                case MsoGradientStyle.msoGradientFromTitle:
                    return GradientStyleType.FromTitle;
                case MsoGradientStyle.msoGradientFromCenter:
                    return GradientStyleType.FromCenter;
                default:
                    return GradientStyleType.Unknown;
            }
        }
        /// <summary>
        /// Tells a preset texture apart from a user-defined one, with Mixed kept separate. A value
        /// that no case matches leaves the switch and reaches the Unknown return below.
        /// </summary>
        internal static TextureType ConvertTextureType(MsoTextureType textureType)
        {
            switch (textureType)
            {
                case MsoTextureType.msoTextureTypeMixed:
                    return TextureType.Mixed;
                case MsoTextureType.msoTexturePreset:
                    return TextureType.Preset;
                case MsoTextureType.msoTextureUserDefined:
                    return TextureType.UserDefined;
            }

            return TextureType.Unknown;
        }

        /// <summary>
        /// Maps the nine anchor positions of a texture, from top-left to bottom-right, plus Mixed.
        /// For example, msoTextureCenter yields TextureAlignment.Center, and any other value
        /// reaches the Unknown return below.
        /// </summary>
        internal static TextureAlignment ConvertTextureAlignment(MsoTextureAlignment textureAlignment)
        {
            switch (textureAlignment)
            {
                case MsoTextureAlignment.msoTextureAlignmentMixed:
                    return TextureAlignment.Mixed;
                case MsoTextureAlignment.msoTextureTopLeft:
                    return TextureAlignment.TopLeft;
                case MsoTextureAlignment.msoTextureTop:
                    return TextureAlignment.Top;
                case MsoTextureAlignment.msoTextureTopRight:
                    return TextureAlignment.TopRight;
                case MsoTextureAlignment.msoTextureLeft:
                    return TextureAlignment.Left;
                case MsoTextureAlignment.msoTextureCenter:
                    return TextureAlignment.Center;
                case MsoTextureAlignment.msoTextureRight:
                    return TextureAlignment.Right;
                case MsoTextureAlignment.msoTextureBottomLeft:
                    return TextureAlignment.BottomLeft;
                case MsoTextureAlignment.msoTextureBottom:
                    return TextureAlignment.Bottom;
                case MsoTextureAlignment.msoTextureBottomRight:
                    return TextureAlignment.BottomRight;
            }

            return TextureAlignment.Unknown;
        }
        /// <summary>
        /// Maps the kind of fill: solid, patterned, gradient, textured, background, picture, or
        /// Mixed. The parameter type is written fully qualified, but it is the same
        /// Microsoft.Office.Core enum that the using directive already brings in.
        /// </summary>
        internal static FillType ConvertFillType(Microsoft.Office.Core.MsoFillType msoFillType)
        {
            switch (msoFillType)
            {
                case Microsoft.Office.Core.MsoFillType.msoFillMixed:
                    return FillType.Mixed;
                case Microsoft.Office.Core.MsoFillType.msoFillSolid:
                    return FillType.Solid;
                case Microsoft.Office.Core.MsoFillType.msoFillPatterned:
                    return FillType.Patterned;
                case Microsoft.Office.Core.MsoFillType.msoFillGradient:
                    return FillType.Gradient;
                case Microsoft.Office.Core.MsoFillType.msoFillTextured:
                    return FillType.Textured;
                case Microsoft.Office.Core.MsoFillType.msoFillBackground:
                    return FillType.Background;
                case Microsoft.Office.Core.MsoFillType.msoFillPicture:
                    return FillType.Picture;
            }
            // Any fill kind without a case above ends here as FillType.Unknown.
            return FillType.Unknown;
        }
        /// <summary>
        /// Maps how many colours a gradient is built from. Unlike the other schema enums in this
        /// class, this one's members carry a Gradient prefix, so msoGradientTwoColors becomes
        /// GradientColorType.GradientTwoColors.
        /// </summary>
        internal static GradientColorType ConvertGradientColorType(Microsoft.Office.Core.MsoGradientColorType gradientColorType)
        {
            switch (gradientColorType)
            {
                case Microsoft.Office.Core.MsoGradientColorType.msoGradientColorMixed:
                    return GradientColorType.GradientColorMixed;
                case Microsoft.Office.Core.MsoGradientColorType.msoGradientOneColor:
                    return GradientColorType.GradientOneColor;
                case Microsoft.Office.Core.MsoGradientColorType.msoGradientTwoColors:
                    return GradientColorType.GradientTwoColors;
                case Microsoft.Office.Core.MsoGradientColorType.msoGradientPresetColors:
                    return GradientColorType.GradientPresetColors;
                case Microsoft.Office.Core.MsoGradientColorType.msoGradientMultiColor:
                    return GradientColorType.GradientMultiColor;
            }

            // Unknown covers every value without a case, so this method returns a value for any
            // input, like the others in this class.
            return GradientColorType.Unknown;
        }
    }
}

/*
 * Builds the schema FillFormat from a PowerPoint or Office core fill COM object. Each of the two
 * converters first reads the properties that every fill has, then switches on the converted fill
 * type to read only the properties that belong to that kind of fill. The wrapper methods take a
 * shape, a shape range, a Font2 or a table background, read its Fill and pass it on. The compiler
 * picks the converter from the declared type of that Fill property. Every COM property read is
 * routed through ComSafeAccessor.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using Microsoft.Office.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using FillFormat = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.FillFormat;
using Enums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using FillFormatPowerPoint = Microsoft.Office.Interop.PowerPoint.FillFormat;
using FillFormatOffice = Microsoft.Office.Core.FillFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class FillFormatExtractor
    {
        #region Private Methods
        /// <summary>
        /// Converter for PowerPoint's own FillFormat. Because it is private, it is reached only
        /// through the wrappers below whose Fill property has this type: the PowerPoint ShapeRange,
        /// Shape and TableBackground. A null fill yields null rather than an empty FillFormat, so
        /// callers can tell "no fill object" apart from "fill with unreadable properties".
        /// </summary>
        private static FillFormat Extract(FillFormatPowerPoint interopFill)
        {
            if (interopFill == null)
            {
                return null;
            }
            // The fill type drives everything that follows. If this read yields no value, fillType
            // is null and matches no case in the switch, so the result carries only the four
            // common properties set just below.
            var fillType = ComSafeAccessor.TryGetAsNullable(() => interopFill.Type).ConvertIfHasValue(FillEnumConverter.ConvertFillType);
            // The tri-state flags become bool? through ?.Equals(msoTrue). For example, msoTrue
            // gives true, while msoFalse or msoTriStateMixed gives false. A read that yields no
            // value gives null, so "unknown" stays distinct from "off".
            var returnValue = new FillFormat
            {
                Type = fillType,
                Transparency = ComSafeAccessor.TryGetAsNullable(() => interopFill.Transparency),
                RotateWithShape = ComSafeAccessor.TryGetAsNullable(() => interopFill.RotateWithObject)?.Equals(MsoTriState.msoTrue),
                Visible = ComSafeAccessor.TryGetAsNullable(() => interopFill.Visible)?.Equals(MsoTriState.msoTrue)
            };

            // There is no default branch, so a fill type added to the schema enum but not listed
            // here silently gets only the common properties. Add a case here and in the Office
            // core converter when extending the enum.
            switch (fillType)
            {
                // These types share the empty branch on purpose, so that a listed type is never
                // mistaken for one that was forgotten.
                case Enums.FillType.Unknown:
                case Enums.FillType.Background:
                case Enums.FillType.Mixed:
                    // These values don't have additional properties
                    break;

                // A solid fill reads only the foreground colour. BackColor stays unset because a
                // solid fill paints with one colour.
                case Enums.FillType.Solid:
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    break;

                // A patterned fill needs both colours plus the pattern kind: the pattern draws
                // ForeColor over BackColor. The pattern goes through FillEnumConverter in the same
                // way as the fill type.
                case Enums.FillType.Patterned:
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    returnValue.BackColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.BackColor));
                    returnValue.Pattern = ComSafeAccessor.TryGetAsNullable(() => interopFill.Pattern).ConvertIfHasValue(FillEnumConverter.ConvertPatternType);
                    break;

                // A gradient fill reads its angle, colour type, style and variant. Its stops are
                // converted as a collection by GradientStopsExtractor, which receives whatever
                // ComSafeAccessor.TryGet returned for GradientStops.
                case Enums.FillType.Gradient:
                    returnValue.GradientAngle = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientAngle);
                    returnValue.GradientColorType = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientColorType).ConvertIfHasValue(FillEnumConverter.ConvertGradientColorType);
                    returnValue.GradientStops = GradientStopsExtractor.Extract(ComSafeAccessor.TryGet(() => interopFill.GradientStops));
                    returnValue.GradientStyle = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientStyle).ConvertIfHasValue(FillEnumConverter.ConvertGradientStyle);
                    returnValue.GradientVariant = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientVariant);
                    break;

                // A textured fill reads only texture geometry, tiling and naming. No colours or
                // pattern are read here, unlike the Picture branch below.
                case Enums.FillType.Textured:
                    returnValue.TextureAlignment = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureAlignment).ConvertIfHasValue(FillEnumConverter.ConvertTextureAlignment);
                    returnValue.TextureHorizontalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureHorizontalScale);
                    returnValue.TextureName = ComSafeAccessor.TryGet(() => interopFill.TextureName);
                    returnValue.TextureOffsetX = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetX);
                    returnValue.TextureOffsetY = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetY);
                    // TextureTile uses the same tri-state to bool? mapping as the common flags
                    // above: only msoTrue becomes true.
                    returnValue.TextureTile = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureTile)?.Equals(MsoTriState.msoTrue);
                    returnValue.TextureType = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureType).ConvertIfHasValue(FillEnumConverter.ConvertTextureType);
                    returnValue.TextureVerticalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureVerticalScale);
                    break;

                // A picture fill reads the colours and pattern and also every texture property
                // that the Textured branch reads, in the same order. When a texture property is
                // added or changed, edit both branches so the two fill types stay consistent.
                case Enums.FillType.Picture:
                    returnValue.BackColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.BackColor));
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    returnValue.Pattern = ComSafeAccessor.TryGetAsNullable(() => interopFill.Pattern).ConvertIfHasValue(FillEnumConverter.ConvertPatternType);
                    returnValue.TextureAlignment = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureAlignment).ConvertIfHasValue(FillEnumConverter.ConvertTextureAlignment);
                    returnValue.TextureHorizontalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureHorizontalScale);
                    returnValue.TextureName = ComSafeAccessor.TryGet(() => interopFill.TextureName);
                    returnValue.TextureOffsetX = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetX);
                    returnValue.TextureOffsetY = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetY);
                    returnValue.TextureTile = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureTile)?.Equals(MsoTriState.msoTrue);
                    returnValue.TextureType = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureType).ConvertIfHasValue(FillEnumConverter.ConvertTextureType);
                    returnValue.TextureVerticalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureVerticalScale);
                    break;
            }

            // Fields outside the chosen branch keep their default values, so consumers must read
            // the schema object by its Type.
            return returnValue;
        }
        #endregion

        #region Internal
        /// <summary>
        /// Converter for the Office core FillFormat, used for Font2 text fills and Office core
        /// shape ranges. Its body mirrors the PowerPoint converter line for line, because the two
        /// interop types share no common interface this code can use. Any change to one must be
        /// copied to the other, or the same fill will serialise differently depending on where it
        /// came from.
        /// </summary>
        internal static FillFormat Extract(FillFormatOffice interopFill)
        {
            if (interopFill == null)
            {
                return null;
            }
            // As in the other converter, a fill type that yields no value skips the switch
            // entirely, and only the common properties below are filled.
            var fillType = ComSafeAccessor.TryGetAsNullable(() => interopFill.Type).ConvertIfHasValue(FillEnumConverter.ConvertFillType);
            var returnValue = new FillFormat
            {
                Type = fillType,
                Transparency = ComSafeAccessor.TryGetAsNullable(() => interopFill.Transparency),
                RotateWithShape = ComSafeAccessor.TryGetAsNullable(() => interopFill.RotateWithObject)?.Equals(MsoTriState.msoTrue),
                Visible = ComSafeAccessor.TryGetAsNullable(() => interopFill.Visible)?.Equals(MsoTriState.msoTrue)
            };

            // The same switch and the same lack of a default branch as in the PowerPoint
            // converter. Keep the case lists of the two converters identical.
            switch (fillType)
            {
                case Enums.FillType.Unknown:
                case Enums.FillType.Background:
                case Enums.FillType.Mixed:
                    // These values don't have additional properties
                    break;

                case Enums.FillType.Solid:
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    break;

                case Enums.FillType.Patterned:
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    returnValue.BackColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.BackColor));
                    returnValue.Pattern = ComSafeAccessor.TryGetAsNullable(() => interopFill.Pattern).ConvertIfHasValue(FillEnumConverter.ConvertPatternType);
                    break;

                case Enums.FillType.Gradient:
                    returnValue.GradientAngle = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientAngle);
                    returnValue.GradientColorType = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientColorType).ConvertIfHasValue(FillEnumConverter.ConvertGradientColorType);
                    returnValue.GradientStops = GradientStopsExtractor.Extract(ComSafeAccessor.TryGet(() => interopFill.GradientStops));
                    returnValue.GradientStyle = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientStyle).ConvertIfHasValue(FillEnumConverter.ConvertGradientStyle);
                    returnValue.GradientVariant = ComSafeAccessor.TryGetAsNullable(() => interopFill.GradientVariant);
                    break;

                case Enums.FillType.Textured:
                    returnValue.TextureAlignment = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureAlignment).ConvertIfHasValue(FillEnumConverter.ConvertTextureAlignment);
                    returnValue.TextureHorizontalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureHorizontalScale);
                    returnValue.TextureName = ComSafeAccessor.TryGet(() => interopFill.TextureName);
                    returnValue.TextureOffsetX = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetX);
                    returnValue.TextureOffsetY = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetY);
                    returnValue.TextureTile = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureTile)?.Equals(MsoTriState.msoTrue);
                    returnValue.TextureType = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureType).ConvertIfHasValue(FillEnumConverter.ConvertTextureType);
                    returnValue.TextureVerticalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureVerticalScale);
                    break;

                // As in the PowerPoint converter, the picture branch repeats the whole texture
                // block after the colours and pattern.
                case Enums.FillType.Picture:
                    returnValue.BackColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.BackColor));
                    returnValue.ForeColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => interopFill.ForeColor));
                    returnValue.Pattern = ComSafeAccessor.TryGetAsNullable(() => interopFill.Pattern).ConvertIfHasValue(FillEnumConverter.ConvertPatternType);
                    returnValue.TextureAlignment = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureAlignment).ConvertIfHasValue(FillEnumConverter.ConvertTextureAlignment);
                    returnValue.TextureHorizontalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureHorizontalScale);
                    returnValue.TextureName = ComSafeAccessor.TryGet(() => interopFill.TextureName);
                    returnValue.TextureOffsetX = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetX);
                    returnValue.TextureOffsetY = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureOffsetY);
                    returnValue.TextureTile = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureTile)?.Equals(MsoTriState.msoTrue);
                    returnValue.TextureType = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureType).ConvertIfHasValue(FillEnumConverter.ConvertTextureType);
                    returnValue.TextureVerticalScale = ComSafeAccessor.TryGetAsNullable(() => interopFill.TextureVerticalScale);
                    break;
            }

            return returnValue;
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// The wrappers check for null and then read .Fill inside the lambda passed to
        /// ComSafeAccessor.TryGet, so the Fill property access itself is also routed through the
        /// accessor. This PowerPoint ShapeRange's Fill resolves to the private PowerPoint
        /// converter.
        /// </summary>
        internal static FillFormat Extract(Microsoft.Office.Interop.PowerPoint.ShapeRange shapeRange)
        {
            return shapeRange == null
                ? null
                : ComSafeAccessor.TryGet(() => Extract(shapeRange.Fill));
        }

        /// <summary>
        /// The Office core ShapeRange exposes the Office core FillFormat, so this call resolves to
        /// the internal Office core converter, not the PowerPoint one.
        /// </summary>
        internal static FillFormat Extract(Microsoft.Office.Core.ShapeRange shapeRange)
        {
            return shapeRange == null
                ? null
                : ComSafeAccessor.TryGet(() => Extract(shapeRange.Fill));
        }

        /// <summary>
        /// Font2.Fill is an Office core FillFormat, which lets text fills go through the same
        /// converter as core shape ranges. A null font returns null without touching COM.
        /// </summary>
        internal static FillFormat Extract(Microsoft.Office.Core.Font2 interopFont2)
        {
            return interopFont2 == null
                ? null
                : ComSafeAccessor.TryGet(() => Extract(interopFont2.Fill));
        }

        /// <summary>
        /// The fill of a single PowerPoint Shape is handled exactly like a PowerPoint ShapeRange
        /// fill, through the private converter.
        /// </summary>
        internal static FillFormat Extract(Microsoft.Office.Interop.PowerPoint.Shape interopShape)
        {
            return interopShape == null
                ? null
                : ComSafeAccessor.TryGet(() => Extract(interopShape.Fill));
        }

        /// <summary>
        /// A table background's Fill is the PowerPoint FillFormat, so table backgrounds produce the
        /// same schema shape as ordinary shape fills.
        /// </summary>
        internal static FillFormat Extract(Microsoft.Office.Interop.PowerPoint.TableBackground interopTableBackground)
        {
            return interopTableBackground == null
                ? null
                : ComSafeAccessor.TryGet(() => Extract(interopTableBackground.Fill));
        }
        #endregion
    }
}

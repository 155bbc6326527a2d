/*
 * Maps the fill properties of PowerPoint interop and Office core FillFormat objects onto the
 * schema FillFormat, with one overload per interop type for each property. Enum-valued properties
 * go through FillEnumConverter and tri-state flags become bool. Guarded reads return null when
 * SafeAccessor.TryGet fails, while plain float, int and string properties are read directly.
 * ForeColor and BackColor pass their color objects on to ColorFormatDefinition through
 * InteropNavigation. GradientStops lazily yields stops for GradientStopDefinition through
 * InteropCollection.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using static BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters.FillEnumConverter;
using FillFormat = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.FillFormat;
using PowerPointFillFormat = Microsoft.Office.Interop.PowerPoint.FillFormat;
using OfficeFillFormat = Microsoft.Office.Core.FillFormat;
using PowerPointColorFormat = Microsoft.Office.Interop.PowerPoint.ColorFormat;
using OfficeColorFormat = Microsoft.Office.Core.ColorFormat;
using MsoTriState = Microsoft.Office.Core.MsoTriState;
using GradientStop = Microsoft.Office.Core.GradientStop;
using GradientStops = Microsoft.Office.Core.GradientStops;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(FillFormat), typeof(FillFormatQuery))]
    public static class FillFormatDefinition
    {
        public static FillType? Type(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Type, out var value) ? (FillType?)null : ConvertFillType(value);

        public static FillType? Type(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Type, out var value) ? (FillType?)null : ConvertFillType(value);

        /// <summary>
        /// Only msoTrue maps to true. msoFalse and any other tri-state value, such as a mixed
        /// state, map to false, so null here means only that the read failed.
        /// </summary>
        public static bool? Visible(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Visible, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        public static bool? Visible(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Visible, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        /// <summary>
        /// Transparency is read without SafeAccessor, so an exception from the property reaches the
        /// caller instead of becoming null. The same holds for the other directly read float, int
        /// and string members of this class.
        /// </summary>
        public static float? Transparency(PowerPointFillFormat ff) => ff.Transparency;
        public static float? Transparency(OfficeFillFormat ff) => ff.Transparency;

        /// <summary>
        /// RotateWithShape reads the interop RotateWithObject property and applies the same
        /// tri-state rule as Visible.
        /// </summary>
        public static bool? RotateWithShape(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.RotateWithObject, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        public static bool? RotateWithShape(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.RotateWithObject, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        public static PatternType? Pattern(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Pattern, out var value) ? (PatternType?)null : ConvertPatternType(value);

        public static PatternType? Pattern(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.Pattern, out var value) ? (PatternType?)null : ConvertPatternType(value);

        /// <summary>
        /// Gradient color type and style are guarded like Type, while GradientVariant and
        /// GradientAngle below are read directly.
        /// </summary>
        public static GradientColorType? GradientColorType(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.GradientColorType, out var value) ? (GradientColorType?)null : ConvertGradientColorType(value);
        public static GradientColorType? GradientColorType(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.GradientColorType, out var value) ? (GradientColorType?)null : ConvertGradientColorType(value);

        public static GradientStyleType? GradientStyle(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.GradientStyle, out var value) ? (GradientStyleType?)null : ConvertGradientStyle(value);
        public static GradientStyleType? GradientStyle(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.GradientStyle, out var value) ? (GradientStyleType?)null : ConvertGradientStyle(value);

        public static int? GradientVariant(PowerPointFillFormat ff) => ff.GradientVariant;
        public static int? GradientVariant(OfficeFillFormat ff) => ff.GradientVariant;

        public static float? GradientAngle(PowerPointFillFormat ff) => ff.GradientAngle;
        public static float? GradientAngle(OfficeFillFormat ff) => ff.GradientAngle;

        public static string TextureName(PowerPointFillFormat ff) => ff.TextureName;
        public static string TextureName(OfficeFillFormat ff) => ff.TextureName;

        /// <summary>
        /// Texture type and alignment give null on a failed read before FillEnumConverter can map
        /// them.
        /// </summary>
        public static TextureType? TextureType(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureType, out var value) ? (TextureType?)null : ConvertTextureType(value);

        public static TextureType? TextureType(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureType, out var value) ? (TextureType?)null : ConvertTextureType(value);

        public static TextureAlignment? TextureAlignment(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureAlignment, out var value) ? (TextureAlignment?)null : ConvertTextureAlignment(value);

        public static TextureAlignment? TextureAlignment(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureAlignment, out var value) ? (TextureAlignment?)null : ConvertTextureAlignment(value);

        public static float? TextureOffsetX(PowerPointFillFormat ff) => ff.TextureOffsetX;
        public static float? TextureOffsetX(OfficeFillFormat ff) => ff.TextureOffsetX;

        public static float? TextureOffsetY(PowerPointFillFormat ff) => ff.TextureOffsetY;
        public static float? TextureOffsetY(OfficeFillFormat ff) => ff.TextureOffsetY;

        public static float? TextureHorizontalScale(PowerPointFillFormat ff) => ff.TextureHorizontalScale;
        public static float? TextureHorizontalScale(OfficeFillFormat ff) => ff.TextureHorizontalScale;

        public static float? TextureVerticalScale(PowerPointFillFormat ff) => ff.TextureVerticalScale;
        public static float? TextureVerticalScale(OfficeFillFormat ff) => ff.TextureVerticalScale;

        /// <summary>
        /// Uses the same rule as Visible: only msoTrue gives true, and a failed read gives null.
        /// </summary>
        public static bool? TextureTile(PowerPointFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureTile, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        public static bool? TextureTile(OfficeFillFormat ff) =>
            !SafeAccessor.TryGet(() => ff.TextureTile, out var v) ? (bool?)null : v == MsoTriState.msoTrue;

        /// <summary>
        /// The color object is returned unconverted. The InteropNavigation attribute points at
        /// ColorFormatDefinition, whose readers have overloads that accept this PowerPoint
        /// ColorFormat type.
        /// </summary>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static PowerPointColorFormat ForeColor(PowerPointFillFormat ff) => ff.ForeColor;

        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static OfficeColorFormat ForeColor(OfficeFillFormat ff) => ff.ForeColor;

        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static PowerPointColorFormat BackColor(PowerPointFillFormat ff) => ff.BackColor;

        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static OfficeColorFormat BackColor(OfficeFillFormat ff) => ff.BackColor;

        /// <summary>
        /// This method is an iterator, so no property is read until the sequence is enumerated. It
        /// yields an empty sequence if either the stop collection or its Count cannot be read.
        /// </summary>
        [InteropCollection(typeof(GradientStopDefinition))]
        public static IEnumerable<GradientStop> GradientStops(PowerPointFillFormat ff)
        {
            if (!SafeAccessor.TryGet(() => ff.GradientStops, out GradientStops stops)) yield break;
            if (!SafeAccessor.TryGet(() => stops.Count, out var count)) yield break;
            // Office collections are indexed from 1, so the loop runs from 1 through count
            // inclusive. A count of 0 yields nothing.
            for (var i = 1; i <= count; i++)
            {
                // idx gives each lambda its own copy, because a for loop's counter is a single
                // variable shared by all iterations.
                var idx = i;
                // A stop whose read fails is skipped and the loop continues. For example, with
                // count 3 and stop 2 failing, stops 1 and 3 are yielded.
                if (SafeAccessor.TryGet(() => stops[idx], out var stop)) yield return stop;
            }
        }

        /// <summary>
        /// Traverses the Office core fill's gradient stops the same way as the PowerPoint overload,
        /// with the same 1-based loop and skip-on-failure rule.
        /// </summary>
        [InteropCollection(typeof(GradientStopDefinition))]
        public static IEnumerable<GradientStop> GradientStops(OfficeFillFormat ff)
        {
            if (!SafeAccessor.TryGet(() => ff.GradientStops, out GradientStops stops)) yield break;
            if (!SafeAccessor.TryGet(() => stops.Count, out var count)) yield break;
            for (var i = 1; i <= count; i++)
            {
                var idx = i;
                if (SafeAccessor.TryGet(() => stops[idx], out var stop)) yield return stop;
            }
        }
    }
}

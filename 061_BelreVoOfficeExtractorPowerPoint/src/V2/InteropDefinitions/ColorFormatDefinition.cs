/*
 * Maps the color properties of both PowerPoint interop and Office core ColorFormat objects onto
 * the schema ColorFormat, with one static reader per property and one overload per interop type,
 * tied to ColorFormatQuery by the InteropDefinition attribute. Reads wrapped in
 * SafeAccessor.TryGet return null when TryGet reports failure. The other readers use the property
 * directly, so any exception it throws reaches the caller.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using static BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters.ColorEnumConverter;
using ColorFormat = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.ColorFormat;
using ColorConverter = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers.ColorConverter;
using PowerPointColorFormat = Microsoft.Office.Interop.PowerPoint.ColorFormat;
using OfficeColorFormat = Microsoft.Office.Core.ColorFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(ColorFormat), typeof(ColorFormatQuery))]
    public static class ColorFormatDefinition
    {
        /// <summary>
        /// Returns null when the RGB read fails. Otherwise the value read is passed to
        /// ColorConverter.OleToHexColor and its string is returned. The Office core overload below
        /// works the same way.
        /// </summary>
        public static string Rgb(PowerPointColorFormat cf)
        {
            return !SafeAccessor.TryGet(() => cf.RGB, out var value) ? null : ColorConverter.OleToHexColor(value);
        }

        public static string Rgb(OfficeColorFormat cf)
        {
            return !SafeAccessor.TryGet(() => cf.RGB, out var value) ? null : ColorConverter.OleToHexColor(value);
        }

        /// <summary>
        /// Type is read without SafeAccessor, unlike Rgb and ThemeColorIndex, so a failing read
        /// throws instead of giving null.
        /// </summary>
        public static ColorFormatType? Type(PowerPointColorFormat cf) => ConvertColorFormatType(cf.Type);
        public static ColorFormatType? Type(OfficeColorFormat cf) => ConvertColorFormatType(cf.Type);

        /// <summary>
        /// The theme color is cast to int and then mapped by ConvertColorThemeIndex. A failed read
        /// gives null rather than a default theme index.
        /// </summary>
        public static ColorThemeIndex? ThemeColorIndex(PowerPointColorFormat cf) =>
            !SafeAccessor.TryGet(() => (int)cf.ObjectThemeColor, out var v) ? (ColorThemeIndex?)null : ConvertColorThemeIndex(v);

        public static ColorThemeIndex? ThemeColorIndex(OfficeColorFormat cf) =>
            !SafeAccessor.TryGet(() => (int)cf.ObjectThemeColor, out var v) ? (ColorThemeIndex?)null : ConvertColorThemeIndex(v);

        public static float? Brightness(PowerPointColorFormat cf) => cf.Brightness;
        public static float? Brightness(OfficeColorFormat cf) => cf.Brightness;

        public static float? TintAndShade(PowerPointColorFormat cf) => cf.TintAndShade;
        public static float? TintAndShade(OfficeColorFormat cf) => cf.TintAndShade;
    }
}

/*
 * Converts Office interop color objects into the schema's color types. A theme color scheme
 * becomes twelve hex strings, and a PowerPoint or Office core ColorFormat becomes a
 * CoreColorFormat holding RGB, type, theme index, brightness and tint/shade. Every RGB value
 * passes through ToHexColor, which turns a missing or invalid value into null. CreateColorFormat
 * then drops any format that has neither an RGB value nor a theme index. The two
 * ExtractColorFormat overloads run the same steps and differ only in the interop type they accept.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using System;
using CoreColorFormat = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.ColorFormat;
using CoreColorScheme = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.ColorScheme;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Extracts the COM color related properties to POCO objects
    /// </summary>
    internal static class ColorExtractor
    {
        /// <summary>
        /// Extract a PowerPoint theme ColorScheme from the COM ThemeColorScheme
        /// </summary>
        public static CoreColorScheme ExtractThemeColors(ThemeColorScheme themeColorScheme)
        {
            // A null scheme gives null rather than a scheme object whose colors are all null.
            if (themeColorScheme == null)
            {
                return null;
            }

            // Each of the twelve slots is read on its own, so a read that yields nothing leaves
            // only that property null.
            return new CoreColorScheme
            {
                Dark1 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeDark1),
                Light1 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeLight1),
                Dark2 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeDark2),
                Light2 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeLight2),
                Accent1 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent1),
                Accent2 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent2),
                Accent3 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent3),
                Accent4 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent4),
                Accent5 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent5),
                Accent6 = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeAccent6),
                Hyperlink = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeHyperlink),
                FollowedHyperlink = ExtractThemeColorHex(themeColorScheme, MsoThemeColorSchemeIndex.msoThemeFollowedHyperlink)
            };
        }

        private static string ExtractThemeColorHex(ThemeColorScheme themeColorScheme, MsoThemeColorSchemeIndex index)
        {
            // The Colors(index).RGB read sits inside the lambda, so a null from TryGetAsNullable,
            // or a value ToHexColor rejects, becomes a null hex string.
            return ToHexColor(
                ComSafeAccessor.TryGetAsNullable(() => themeColorScheme.Colors(index).RGB));
        }

        /// <summary>
        /// Extract ColorFormat properties to the POCO object
        /// </summary>
        public static CoreColorFormat ExtractColorFormat(this PowerPoint.ColorFormat interopColor)
        {
            if (interopColor == null)
            {
                return null;
            }

            // The type is converted only when the read produced a value. Otherwise it stays null,
            // the Scheme check below fails, and no theme index is read.
            var type = ComSafeAccessor.TryGetAsNullable(() => interopColor.Type)
                .ConvertIfHasValue(ColorEnumConverter.ConvertColorFormatType);
            int? themeColorIndex = null;
            // RGB is read whatever the type, so a Scheme color can carry both an RGB string and a
            // theme index.
            var rgb = ExtractRGBColor(interopColor);
            // Theme color is set only when type is THEME
            if (type == ColorFormatType.Scheme)
            {
                // The ObjectThemeColor enum is cast to int? because CreateColorFormat passes it to
                // ColorEnumConverter.ConvertColorThemeIndex, which takes that type.
                themeColorIndex = (int?)ComSafeAccessor.TryGetAsNullable(() => interopColor.ObjectThemeColor);
            }

            // Brightness and TintAndShade are read for every type, but they never decide on their
            // own whether a result is returned.
            var brightness = ComSafeAccessor.TryGetAsNullable(() => interopColor.Brightness);
            var tintAndShade = ComSafeAccessor.TryGetAsNullable(() => interopColor.TintAndShade);

            return CreateColorFormat(rgb, type, themeColorIndex, brightness, tintAndShade);
        }

        /// <summary>
        /// Runs the same steps as the PowerPoint overload for the Office core ColorFormat.
        /// FontExtractor uses it for Font2 underline and highlight colors.
        /// </summary>
        public static CoreColorFormat ExtractColorFormat(this Microsoft.Office.Core.ColorFormat interopColor)
        {
            if (interopColor == null)
            {
                return null;
            }

            var type = ComSafeAccessor.TryGetAsNullable(() => interopColor.Type)
                .ConvertIfHasValue(ColorEnumConverter.ConvertColorFormatType);
            int? themeColorIndex = null;
            var rgb = ExtractRGBColor(interopColor);
            // Theme color is set only when type is THEME
            if (type == ColorFormatType.Scheme)
            {
                themeColorIndex = (int?)ComSafeAccessor.TryGetAsNullable(() => interopColor.ObjectThemeColor);
            }

            var brightness = ComSafeAccessor.TryGetAsNullable(() => interopColor.Brightness);
            var tintAndShade = ComSafeAccessor.TryGetAsNullable(() => interopColor.TintAndShade);

            return CreateColorFormat(rgb, type, themeColorIndex, brightness, tintAndShade);
        }

        /// <summary>
        /// Separate RGB readers exist because the Office core and PowerPoint ColorFormat are
        /// distinct interop types with no shared member to call.
        /// </summary>
        private static string ExtractRGBColor(Microsoft.Office.Core.ColorFormat interopColor)
        {
            return ToHexColor(
                ComSafeAccessor.TryGetAsNullable(() => interopColor.RGB));
        }

        private static string ExtractRGBColor(PowerPoint.ColorFormat interopColor)
        {
            return ToHexColor(
                ComSafeAccessor.TryGetAsNullable(() => interopColor.RGB));
        }

        /// <summary>
        /// Returns null when the value is absent or fails ColorConverter.IsOleColorValid; otherwise
        /// the OLE color goes to OleToHexColor.
        /// </summary>
        private static string ToHexColor(int? oleColor)
        {
            if (!oleColor.HasValue || !ColorConverter.IsOleColorValid(oleColor.Value))
            {
                return null;
            }

            return ColorConverter.OleToHexColor(oleColor.Value);
        }

        private static CoreColorFormat CreateColorFormat(
            string rgb,
            ColorFormatType? type,
            int? themeColorIndex,
            float? brightness,
            float? tintAndShade)
        {
            // A format is kept only if it has an RGB string or a theme index. For example, a
            // Scheme color whose ObjectThemeColor read fails and whose RGB is invalid yields null,
            // even though its type and brightness are known.
            if (rgb == null && !themeColorIndex.HasValue)
            {
                return null;
            }

            // The raw theme index goes through ConvertColorThemeIndex here, so both
            // ExtractColorFormat overloads pass the untranslated int?.
            return new CoreColorFormat
            {
                Rgb = rgb,
                Type = type,
                ThemeColorIndex = ColorEnumConverter.ConvertColorThemeIndex(themeColorIndex),
                Brightness = brightness,
                TintAndShade = tintAndShade
            };
        }
    }
}

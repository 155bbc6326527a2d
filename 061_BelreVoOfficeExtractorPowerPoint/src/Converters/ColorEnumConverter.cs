/*
 * Translates Office colour enums into the extractor's schema enums: the kind of colour format and
 * the theme colour slot. Both methods are stateless switches on one value, independent of each
 * other and of call order. Unmatched input falls back to a default member instead of throwing.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    /// <summary>Contains methods to convert Color enums from Microsoft Office Interop to the corresponding Extractor enum</summary>
    internal static class ColorEnumConverter
    {
        /// <summary>
        /// Converts the Office colour type to the Extractor's colour format; every type other than
        /// RGB and Scheme, including unknown ones, is reported as Unknown.
        /// </summary>
        internal static ColorFormatType ConvertColorFormatType(Microsoft.Office.Core.MsoColorType interopType)
        {
            switch (interopType)
            {
                case Microsoft.Office.Core.MsoColorType.msoColorTypeRGB:
                    return ColorFormatType.RGB;

                case Microsoft.Office.Core.MsoColorType.msoColorTypeScheme:
                    return ColorFormatType.Scheme;

                default:
                    return ColorFormatType.Unknown;
            }
        }
        /// <summary>
        /// Converts Interop MsoThemeColorIndex to the Extractor's enum.
        /// Ref: https://learn.microsoft.com/en-us/dotnet/api/microsoft.office.core.msothemecolorindex?view=ms-office-openxml-2.0serverversion-10.0-preview3&viewFallbackFrom=ms-officedesktop
        /// </summary>
        public static ColorThemeIndex ConvertColorThemeIndex(int? themeColorIndex)
        {
            // The parameter is a nullable int rather than the interop enum, so each label casts an
            // MsoThemeColorIndex member to int to form a constant case. Switching on int? lets a
            // null input reach the switch, where null matches no constant label and goes to the
            // default branch.
            switch (themeColorIndex)
            {
                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorBackground1:
                    return ColorThemeIndex.Background1;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorBackground2:
                    return ColorThemeIndex.Background2;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorText1:
                    return ColorThemeIndex.Text1;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorText2:
                    return ColorThemeIndex.Text2;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent1:
                    return ColorThemeIndex.Accent1;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent2:
                    return ColorThemeIndex.Accent2;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent3:
                    return ColorThemeIndex.Accent3;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent4:
                    return ColorThemeIndex.Accent4;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent5:
                    return ColorThemeIndex.Accent5;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorAccent6:
                    return ColorThemeIndex.Accent6;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorHyperlink:
                    return ColorThemeIndex.Hyperlink;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorFollowedHyperlink:
                    return ColorThemeIndex.FollowedHyperlink;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorDark1:
                    return ColorThemeIndex.Dark1;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorLight1:
                    return ColorThemeIndex.Light1;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorDark2:
                    return ColorThemeIndex.Dark2;

                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorLight2:
                    return ColorThemeIndex.Light2;

                // This explicit member and the default branch both return NotThemeColor. As a
                // result, the output cannot tell this member apart from a null input or from an
                // integer with no matching label.
                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoNotThemeColor:
                    return ColorThemeIndex.NotThemeColor;

                // Mixed gets its own ColorMixed result instead of sharing NotThemeColor, so it
                // stays distinguishable from the fallback.
                case (int)Microsoft.Office.Core.MsoThemeColorIndex.msoThemeColorMixed:
                    return ColorThemeIndex.ColorMixed;
                // Unlike the converters for colour format and chart enums, this fallback returns
                // NotThemeColor rather than an Unknown member.
                default:
                    return ColorThemeIndex.NotThemeColor;
            }
        }
    }
}

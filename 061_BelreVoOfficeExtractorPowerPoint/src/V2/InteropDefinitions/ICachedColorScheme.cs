/*
 * Describes an Office ThemeColorScheme as twelve named color slots. Each slot is a nullable string
 * read through a TryGet method returning bool with an out parameter, or through a property.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedColorScheme
    {
        /// <summary>
        /// Element comes from Microsoft.Office.Core rather than the PowerPoint interop namespace.
        /// </summary>
        Microsoft.Office.Core.ThemeColorScheme Element { get; }

        /// <summary>
        /// Dark1, Light1, Dark2, Light2, Accent1 to Accent6, Hyperlink and FollowedHyperlink make
        /// twelve slots. Each is a string, matching how Rgb is typed in ICachedColorFormat.
        /// </summary>
        bool TryGetDark1(out string? value);

        string? Dark1 { get; }

        bool TryGetLight1(out string? value);

        string? Light1 { get; }

        bool TryGetDark2(out string? value);

        string? Dark2 { get; }

        bool TryGetLight2(out string? value);

        string? Light2 { get; }

        bool TryGetAccent1(out string? value);

        string? Accent1 { get; }

        bool TryGetAccent2(out string? value);

        string? Accent2 { get; }

        bool TryGetAccent3(out string? value);

        string? Accent3 { get; }

        bool TryGetAccent4(out string? value);

        string? Accent4 { get; }

        bool TryGetAccent5(out string? value);

        string? Accent5 { get; }

        bool TryGetAccent6(out string? value);

        string? Accent6 { get; }

        /// <summary>
        /// Hyperlink and FollowedHyperlink are the two slots outside the Dark, Light and Accent
        /// groups.
        /// </summary>
        bool TryGetHyperlink(out string? value);

        string? Hyperlink { get; }

        bool TryGetFollowedHyperlink(out string? value);

        string? FollowedHyperlink { get; }
    }
}

/*
 * Describes a color as nullable values: an Rgb string, its kind as a core ColorFormatType, a theme
 * color index, brightness, and tint and shade. Each value is read through a TryGet method with a
 * bool result and an out parameter, or through a property. There is no Element property, so the
 * interop color object cannot be reached through this interface.
 */
using PowerPointCore = global::BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointCoreEnums = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using PowerPointCoreHelpers = global::BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Helpers;
using PowerPointInterop = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using PowerPointInteropInterfaces = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using PowerPointInteropQuerying = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using PowerPointInteropQueries = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using PowerPointInteropHelpers = global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public interface ICachedColorFormat
    {
        /// <summary>
        /// Rgb is typed as a string rather than a number.
        /// </summary>
        bool TryGetRgb(out string? value);

        string? Rgb { get; }

        bool TryGetType(out PowerPointCoreEnums.ColorFormatType? value);

        PowerPointCoreEnums.ColorFormatType? Type { get; }

        /// <summary>
        /// ThemeColorIndex uses the core ColorThemeIndex enum, read separately from Type.
        /// </summary>
        bool TryGetThemeColorIndex(out PowerPointCoreEnums.ColorThemeIndex? value);

        PowerPointCoreEnums.ColorThemeIndex? ThemeColorIndex { get; }

        /// <summary>
        /// Brightness and TintAndShade are nullable floats, each with its own TryGet form.
        /// </summary>
        bool TryGetBrightness(out float? value);

        float? Brightness { get; }

        bool TryGetTintAndShade(out float? value);

        float? TintAndShade { get; }
    }
}

/*
 * Describes an interop fill as nullable values covering its kind, visibility and transparency,
 * pattern, gradient settings and texture settings. Each value is read through a TryGet method
 * returning bool with an out parameter, or through a property of the same type. Fore and back
 * colors come as ICachedColorFormat wrappers, and gradient stops as a read-only list. There is no
 * Element property, so the interop fill object cannot be reached through this interface.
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
    public interface ICachedFillFormat
    {
        /// <summary>
        /// Type is the core FillType enum, read separately from the pattern, gradient and texture
        /// members.
        /// </summary>
        bool TryGetType(out PowerPointCoreEnums.FillType? value);

        PowerPointCoreEnums.FillType? Type { get; }

        bool TryGetVisible(out bool? value);

        bool? Visible { get; }

        bool TryGetTransparency(out float? value);

        float? Transparency { get; }

        bool TryGetRotateWithShape(out bool? value);

        bool? RotateWithShape { get; }

        /// <summary>
        /// Pattern uses the core PatternType enum.
        /// </summary>
        bool TryGetPattern(out PowerPointCoreEnums.PatternType? value);

        PowerPointCoreEnums.PatternType? Pattern { get; }

        /// <summary>
        /// GradientColorType and GradientStyle use core enums, while GradientVariant is an int and
        /// GradientAngle is a float.
        /// </summary>
        bool TryGetGradientColorType(out PowerPointCoreEnums.GradientColorType? value);

        PowerPointCoreEnums.GradientColorType? GradientColorType { get; }

        bool TryGetGradientStyle(out PowerPointCoreEnums.GradientStyleType? value);

        PowerPointCoreEnums.GradientStyleType? GradientStyle { get; }

        bool TryGetGradientVariant(out int? value);

        int? GradientVariant { get; }

        bool TryGetGradientAngle(out float? value);

        float? GradientAngle { get; }

        /// <summary>
        /// TextureName is a string, while TextureType and TextureAlignment use core enums.
        /// </summary>
        bool TryGetTextureName(out string? value);

        string? TextureName { get; }

        bool TryGetTextureType(out PowerPointCoreEnums.TextureType? value);

        PowerPointCoreEnums.TextureType? TextureType { get; }

        bool TryGetTextureAlignment(out PowerPointCoreEnums.TextureAlignment? value);

        PowerPointCoreEnums.TextureAlignment? TextureAlignment { get; }

        bool TryGetTextureOffsetX(out float? value);

        float? TextureOffsetX { get; }

        bool TryGetTextureOffsetY(out float? value);

        float? TextureOffsetY { get; }

        /// <summary>
        /// TextureHorizontalScale and TextureVerticalScale are nullable floats, next to the
        /// TextureTile flag.
        /// </summary>
        bool TryGetTextureHorizontalScale(out float? value);

        float? TextureHorizontalScale { get; }

        bool TryGetTextureVerticalScale(out float? value);

        float? TextureVerticalScale { get; }

        bool TryGetTextureTile(out bool? value);

        bool? TextureTile { get; }

        /// <summary>
        /// ForeColor and BackColor have no TryGet counterparts and are declared non-nullable.
        /// </summary>
        PowerPointInteropInterfaces.ICachedColorFormat ForeColor { get; }

        PowerPointInteropInterfaces.ICachedColorFormat BackColor { get; }

        /// <summary>
        /// GradientStops has no TryGet counterpart and is exposed only as a read-only list of
        /// ICachedGradientStop.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<PowerPointInteropInterfaces.ICachedGradientStop> GradientStops { get; }
    }
}

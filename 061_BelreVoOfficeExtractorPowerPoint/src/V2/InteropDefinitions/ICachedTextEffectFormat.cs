/*
 * Exposes a WordArt-style TextEffectFormat through Element. Its bold and italic flags, tracking,
 * rotated characters, normalized height, kerned pairs, font size and font name each come as a
 * bool-returning TryGet method paired with a nullable property.
 */
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTextEffectFormat {
    TextEffectFormat Element { get; }
    bool TryGetFontBold(out bool? value);
    bool? FontBold { get; }
    bool TryGetFontItalic(out bool? value);
    bool? FontItalic { get; }
    bool TryGetTracking(out float? value);
    float? Tracking { get; }
    bool TryGetRotatedChars(out bool? value);
    bool? RotatedChars { get; }
    bool TryGetNormalizedHeight(out bool? value);
    bool? NormalizedHeight { get; }
    bool TryGetKernedPairs(out bool? value);
    bool? KernedPairs { get; }
    bool TryGetFontSize(out float? value);
    float? FontSize { get; }
    bool TryGetFontName(out string value);
    string FontName { get; }
}

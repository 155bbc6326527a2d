/*
 * Exposes a PowerPoint SlideShowSettings object through Element. Each setting has a TryGet method
 * whose bool result says whether the value was obtained, and a nullable property of the same name.
 * The settings cover show type, animation and narration, looping, starting and ending slide,
 * advance mode and range type.
 */
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedSlideShowSettings {
    SlideShowSettings Element { get; }
    bool TryGetShowType(out SlideShowType? value);
    SlideShowType? ShowType { get; }
    bool TryGetShowWithAnimation(out bool? value);
    bool? ShowWithAnimation { get; }
    bool TryGetShowWithNarration(out bool? value);
    bool? ShowWithNarration { get; }
    bool TryGetLoopUntilStopped(out bool? value);
    bool? LoopUntilStopped { get; }
    bool TryGetStartingSlide(out int? value);
    int? StartingSlide { get; }
    bool TryGetEndingSlide(out int? value);
    int? EndingSlide { get; }
    bool TryGetAdvanceMode(out SlideShowAdvanceMode? value);
    SlideShowAdvanceMode? AdvanceMode { get; }
    bool TryGetRangeType(out SlideShowRangeType? value);
    SlideShowRangeType? RangeType { get; }
}

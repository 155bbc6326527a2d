/*
 * Gives a frame-level format view of a TextFrame2, the same interop type the text frame interface
 * holds as its Element. The format covers auto-size, the four margins, orientation, vertical
 * anchor, word wrap and the frame's bounds. Each value comes from a bool-returning TryGet method
 * or from a nullable property of the same name.
 */
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedTextFrameFormat {
    TextFrame2 Element { get; }
    bool TryGetAutoSize(out AutoSize? value);
    AutoSize? AutoSize { get; }
    bool TryGetMarginBottom(out float? value);
    float? MarginBottom { get; }
    bool TryGetMarginLeft(out float? value);
    float? MarginLeft { get; }
    bool TryGetMarginRight(out float? value);
    float? MarginRight { get; }
    bool TryGetMarginTop(out float? value);
    float? MarginTop { get; }
    bool TryGetOrientation(out TextOrientation? value);
    TextOrientation? Orientation { get; }
    bool TryGetVerticalAnchor(out VerticalAnchor? value);
    VerticalAnchor? VerticalAnchor { get; }
    bool TryGetWordWrap(out bool? value);
    bool? WordWrap { get; }
    /// <summary>
    /// The bound values are floats like the margins and follow the same TryGet and nullable
    /// pattern.
    /// </summary>
    bool TryGetBoundLeft(out float? value);
    float? BoundLeft { get; }
    bool TryGetBoundTop(out float? value);
    float? BoundTop { get; }
    bool TryGetBoundHeight(out float? value);
    float? BoundHeight { get; }
    bool TryGetBoundWidth(out float? value);
    float? BoundWidth { get; }
}

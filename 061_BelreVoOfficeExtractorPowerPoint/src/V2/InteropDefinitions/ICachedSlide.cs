/*
 * Declares the read surface over one PowerPoint Slide, which Element exposes. Each fact comes as a
 * pair: a TryGet method that reports through its bool whether a value was obtained and hands it
 * out, and a nullable property of the same name. For nested objects such as the design, master,
 * layout, background and notes page, the TryGet method hands out the raw interop object, while the
 * property returns the matching ICached wrapper.
 */
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using System.Collections.Generic;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
public interface ICachedSlide {
    Slide Element { get; }
    bool TryGetSlideId(out int? value);
    int? SlideId { get; }
    bool TryGetName(out string value);
    string Name { get; }
    bool TryGetSlideNumber(out int? value);
    int? SlideNumber { get; }
    bool TryGetLayout(out SlideLayoutType? value);
    SlideLayoutType? Layout { get; }
    bool TryGetDesign(out Design value);
    ICachedDesign Design { get; }
    bool TryGetSlideMaster(out Master value);
    ICachedMaster SlideMaster { get; }
    bool TryGetCustomLayout(out CustomLayout value);
    ICachedCustomLayout CustomLayout { get; }
    bool TryGetHidden(out bool? value);
    bool? Hidden { get; }
    bool TryGetDisplayMasterShapes(out bool? value);
    bool? DisplayMasterShapes { get; }
    bool TryGetFollowMasterBackground(out bool? value);
    bool? FollowMasterBackground { get; }
    bool TryGetBackground(out FillFormat value);
    ICachedFillFormat Background { get; }
    bool TryGetHeadersFooters(out HeadersFooters value);
    ICachedHeadersFooters HeadersFooters { get; }
    bool TryGetNotesPage(out Slide value);
    ICachedNotesPage NotesPage { get; }
    /// <summary>
    /// Tags and Shapes have no TryGet partner and are exposed only as read-only lists of wrappers.
    /// </summary>
    IReadOnlyList<ICachedTag> Tags { get; }
    IReadOnlyList<ICachedShape> Shapes { get; }
    int? Index { get; }
}

/*
 * Page geometry: first slide number, slide and notes orientation, slide width and height, and a
 * slide size type.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class PageSetup
{
    public int? FirstSlideNumber { get; set; }

    public Orientation? NotesOrientation { get; set; }

    public Orientation? SlideOrientation { get; set; }

    public float? SlideHeight { get; set; }

    public float? SlideWidth { get; set; }

    public SlideSizeType? SlideSize { get; set; }
}

/*
 * A named section covering SlidesCount slides from FirstSlideIndex.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class SlideSection
{
    public string Name { get; set; }

    public int? FirstSlideIndex { get; set; }

    public int? SlidesCount { get; set; }
}

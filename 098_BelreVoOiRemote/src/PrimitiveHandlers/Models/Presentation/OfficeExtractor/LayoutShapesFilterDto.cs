/*
 * Shape-section filter for layout shapes, adding a list of layout-and-shape references.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class LayoutShapesFilterDto : BaseShapeSectionFilterDto
    {
        public IList<LayoutShapeRefDto> Refs { get; set; }
    }
}

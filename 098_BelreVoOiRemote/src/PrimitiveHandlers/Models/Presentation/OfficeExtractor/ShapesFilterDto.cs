/*
 * Shape-section filter for slide shapes, adding a list of shape references.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class ShapesFilterDto : BaseShapeSectionFilterDto
    {
        public IList<ShapeFilterDto> Refs { get; set; }
    }
}

/*
 * Shape-section filter for master shapes, adding a list of master shape references.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class MasterShapesFilterDto : BaseShapeSectionFilterDto
    {
        public IList<MasterShapeRefDto> Refs { get; set; }
    }
}

/*
 * Identifies one shape by slide id, shape id and name, with optional child shape ids.
 */
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor
{
    public class ShapeFilterDto
    {
        public string SlideId { get; set; }

        public string ShapeId { get; set; }

        public string Name { get; set; }

        public IList<string> ChildShapeIds { get; set; }
    }
}

using System;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class OfficeExtractorShapeRef
    {
        /// <summary>
        /// Slide identifier to extract.
        /// </summary>
        public string SlideId { get; }

        /// <summary>
        /// Shape identifier to extract.
        /// </summary>
        public string ShapeId { get; }

        /// <summary>
        /// Optional shape name. This is only intended as secondary human readable hint of what the shape intends to contain because <see cref="ShapeId"/> is preferred for matching.
        /// </summary>
        public string Name { get; set; }

        public IList<string> ChildShapeIds { get; set; }

        /// <summary>
        /// Shape id is validated before slide id, so when both are missing the exception names
        /// shapeId.
        /// </summary>
        public OfficeExtractorShapeRef(string slideId, string shapeId, string name = null, IList<string> childShapeIds = null)
        {
            if (string.IsNullOrEmpty(shapeId))
            {
                throw new ArgumentException("ShapeId cannot be null or empty", nameof(shapeId));
            }
            if (string.IsNullOrEmpty(slideId))
            {
                throw new ArgumentException("SlideId cannot be null or empty", nameof(slideId));
            }
            SlideId = slideId;
            ShapeId = shapeId;
            Name = name;
            ChildShapeIds = childShapeIds;
        }

        /// <summary>
        /// Name and ChildShapeIds take no part in matching; only slide and shape ids, compared
        /// case-sensitively.
        /// </summary>
        public bool Matches(string slideId, string shapeId) => SlideId == slideId && ShapeId == shapeId;
    }
}

/*
 * Names one layout shape to extract as an immutable pair of layout name and shape identifier,
 * which the layout filter tests against.
 */
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class OfficeExtractorLayoutShapeRef
    {
        /// <summary>
        /// Layout name to extract.
        /// </summary>
        public String LayoutName { get; }

        /// <summary>
        /// Shape identifier to extract.
        /// </summary>
        public string ShapeId { get; }

        /// <summary>
        /// Rejects null or empty values, so a built reference never matches a null argument.
        /// </summary>
        public OfficeExtractorLayoutShapeRef(string layoutName, string shapeId)
        {
            if (string.IsNullOrEmpty(layoutName))
            {
                throw new ArgumentException("LayoutName cannot be null or empty", nameof(layoutName));
            }
            if (string.IsNullOrEmpty(shapeId))
            {
                throw new ArgumentException("ShapeId cannot be null or empty", nameof(shapeId));
            }

            LayoutName = layoutName;
            ShapeId = shapeId;
        }

        /// <summary>
        /// Both parts use ordinal, case-sensitive string equality.
        /// </summary>
        public bool Matches(string layoutName, string shapeId) => LayoutName == layoutName && ShapeId == shapeId;
    }
}

/*
 * Holds one immutable master shape identifier, rejected when null or empty, which the master
 * filter compares by ordinal, case-sensitive equality.
 */
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class OfficeExtractorMasterShapeRef
    {
        /// <summary>
        /// Shape identifier to extract.
        /// </summary>
        public string ShapeId { get; }

        public OfficeExtractorMasterShapeRef(string shapeId)
        {
            if (string.IsNullOrEmpty(shapeId))
            {
                throw new ArgumentException("ShapeId cannot be null or empty", nameof(shapeId));
            }

            ShapeId = shapeId;
        }

        /// <summary>
        /// A null argument never matches because the stored value is non-empty.
        /// </summary>
        public bool Matches(string shapeId) => ShapeId == shapeId;
    }
}

/*
 * Locates one shape on one slide by a positive slide index and shape id. The constructor rejects
 * zero or negative values, but default(CellPlaceholder) still holds zeros.
 */
using System;

namespace DMUtilities.Models
{
    public struct CellPlaceholder
    {
        public int SlideIndex { get; }

        public int ShapeId { get; }

        public CellPlaceholder(int slideIndex, int shapeId)
        {
            if (slideIndex <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(slideIndex));
            }

            if (shapeId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(shapeId));
            }

            SlideIndex = slideIndex;
            ShapeId = shapeId;
        }
    }
}

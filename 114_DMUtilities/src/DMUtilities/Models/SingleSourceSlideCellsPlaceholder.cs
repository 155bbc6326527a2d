/*
 * Groups several shape ids on one positive slide index. ShapeIds is a read-only wrapper around the
 * given list, not a copy, so later changes to that list show through it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace DMUtilities.Models
{
    public struct SingleSourceSlideCellsPlaceholder
    {
        public int SlideIndex { get; }

        public ReadOnlyCollection<int> ShapeIds { get; }

        public SingleSourceSlideCellsPlaceholder(int slideIndex, IList<int> shapeIds)
        {
            if (slideIndex <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(slideIndex));
            }
            if (shapeIds == null)
            {
                throw new ArgumentNullException(nameof(shapeIds));
            }

            SlideIndex = slideIndex;
            ShapeIds = new ReadOnlyCollection<int>(shapeIds);
        }
    }
}

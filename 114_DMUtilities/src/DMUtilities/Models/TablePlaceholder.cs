/*
 * Groups a table's cell placeholders by slide index, keeping shape ids in input order within each
 * slide, and exposes one SingleSourceSlideCellsPlaceholder per slide, sorted by ascending slide
 * index.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace DMUtilities.Models
{
    public class TablePlaceholder : IEnumerable<SingleSourceSlideCellsPlaceholder>
    {
        private readonly Dictionary<int, IList<int>> _dictionary;
        private readonly ReadOnlyCollection<SingleSourceSlideCellsPlaceholder> _cellRangePlaceholders;

        public TablePlaceholder(IList<CellPlaceholder> cellPlaceholders)
        {
            if (cellPlaceholders == null) {
                throw new ArgumentNullException(nameof(cellPlaceholders));
            }

            _dictionary = new Dictionary<int, IList<int>>();
            // Duplicate slide/shape pairs are kept rather than merged, and the first time a slide
            // is seen it gets a new id list.
            foreach (var cell in cellPlaceholders) {
                if (!_dictionary.ContainsKey(cell.SlideIndex)) {
                    _dictionary.Add(cell.SlideIndex, new List<int>());
                }
                _dictionary[cell.SlideIndex].Add(cell.ShapeId);
            }

            // For cells (2,5), (1,7) and (2,9), this yields slide 1 with [7], then slide 2 with
            // [5, 9].
            _cellRangePlaceholders = new ReadOnlyCollection<SingleSourceSlideCellsPlaceholder>(_dictionary
                .Select(x => new SingleSourceSlideCellsPlaceholder(x.Key, x.Value))
                .OrderBy(x => x.SlideIndex)
                .ToList());
        }

        public IEnumerator<SingleSourceSlideCellsPlaceholder> GetEnumerator()
        {
            return _cellRangePlaceholders.GetEnumerator();
        }

        System.Collections.IEnumerator
            System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}

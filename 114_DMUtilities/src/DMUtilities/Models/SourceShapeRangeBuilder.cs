/*
 * Turns every shape of a PowerPoint presentation into an ordered list of slide/shape-id
 * placeholders and cuts that list into tables of fixed size. The calls must run in order:
 * GetAllSourceShapes fills the per-slide dictionary, SortAllSourceShapes orders each slide's
 * shapes with the caller's delegate and flattens them, and Build groups the result. Each step
 * returns the builder for chaining.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Utilities.Office.PowerPoint;
using Microsoft.Office.Interop.PowerPoint;

namespace DMUtilities.Models
{
    public class SourceShapeRangeBuilder
    {
        private readonly Dictionary<int, List<Shape>> _allShapes = new Dictionary<int, List<Shape>>();
        private ReadOnlyCollection<CellPlaceholder> _allOrderedShapes;

        public SourceShapeRangeBuilder GetAllSourceShapes(Presentation sourcePresentation)
        {
            if (sourcePresentation == null) {
                throw new ArgumentNullException(nameof(sourcePresentation));
            }

            foreach (Slide slide in sourcePresentation.Slides) {
                // Dictionary.Add throws on a repeated slide index, so calling this twice on the
                // same builder fails.
                _allShapes.Add(slide.SlideIndex, slide.Shapes.Cast<Shape>().ToList());
            }
            return this;
        }

        public SourceShapeRangeBuilder SortAllSourceShapes(SortShapesDelegate sortShapesAction)
        {
            if (sortShapesAction == null) {
                throw new ArgumentNullException(nameof(sortShapesAction));
            }

            var list = new List<CellPlaceholder>();
            foreach (var pair in _allShapes) {
                var sortedShapes = sortShapesAction(pair.Value);
                list.AddRange(sortedShapes.Select(shape => new CellPlaceholder(pair.Key, shape.Id)));
            }

            _allOrderedShapes = new ReadOnlyCollection<CellPlaceholder>(list);
            return this;
        }

        public ReadOnlyCollection<TablePlaceholder> Build(int availablePlaceholders)
        {
            if (availablePlaceholders <= 0) {
                throw new InvalidOperationException("This table doesn't contain available placeholder(s).");
            }

            // Splits the list into consecutive chunks of availablePlaceholders: with 7 shapes and
            // 3 per table, indices 0–2, 3–5 and 6 form three tables, and the last holds one shape.
            // If SortAllSourceShapes hasn't run, _allOrderedShapes is null and this throws.
            return new ReadOnlyCollection<TablePlaceholder>(_allOrderedShapes
                .Select((shape, index) => new { shape, index })
                .GroupBy(x => x.index / availablePlaceholders)
                .Select(group => group.Select(x => x.shape).ToArray())
                .Select(cellPlaceholders => new TablePlaceholder(cellPlaceholders))
                .ToList());
        }
    }
}

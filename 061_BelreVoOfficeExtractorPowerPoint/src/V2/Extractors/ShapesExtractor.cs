/*
 * Turns a list of cached shapes into output shapes, keeping input order and leaving out those the
 * query's filter rejects.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ShapesExtractor
    {
        public static IList<Shape> ExtractShapes(
            IReadOnlyList<ICachedShape> shapes,
            ShapesQuery shapesQuery)
        {
            // A null query or list gives null, while an empty list gives an empty list.
            if (shapesQuery == null)
                return null;

            if (shapes == null)
                return null;

            // Compiled once and shared by every shape in the list.
            var compiledWhere = CompiledShapeWhere.From(shapesQuery.Where);

            // Rejected shapes come back as null and OfType drops them, so three shapes with one
            // rejected give a list of two.
            return shapes
                .Select(cachedShape => ShapeExtractor.ExtractShape(cachedShape, shapesQuery, compiledWhere))
                .OfType<Shape>()
                .ToList();
        }
    }
}

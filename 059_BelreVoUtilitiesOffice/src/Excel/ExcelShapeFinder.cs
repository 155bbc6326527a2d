using Microsoft.Office.Core;
using Microsoft.Office.Interop.Excel;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Searches for a shape on a worksheet
    /// </summary>
    internal static class ExcelShapeFinder
    {
        /// <summary>
        /// Finds a shape on a sheet based on the shape ID
        /// </summary>
        /// <param name="shapeId">The shape ID</param>
        /// <param name="shapes">The shapes to search</param>
        /// <returns>The first shape with the matching id if it exists, otherwise null</returns>
        public static Shape FindShape(long shapeId, Shapes shapes)
        {
            // An empty or null collection gives null, the same result as no match.
            if (shapes == null || shapes.Count == 0)
            {
                return null;
            }
            // Grouped children are searched too, so an ID that belongs to a shape inside a group
            // is found. The top-level group shape itself can also match.
            return GetAllShapesIncludingGroupedShapes(shapes).FirstOrDefault(s => s.ID == shapeId);
        }

        /// <summary>
        /// Returns all the shapes in the sheet including the shapes that are in grouped shape
        /// </summary>
        /// <param name="shapes">The shapes that we wants to get shapes from</param>
        /// <returns>All the shapes (including shapes inside a group)</returns>
        public static IList<Shape> GetAllShapesIncludingGroupedShapes(Shapes shapes)
        {
            var allShapes = new List<Shape>();
            if (shapes == null || shapes.Count == 0)
            {
                return allShapes;
            }
            foreach (Shape shape in shapes)
            {
                allShapes.Add(shape);
                // Only one level of grouping is flattened. Members of nested groups are reached
                // only through their parent group's GroupItems, as listed by the interop.
                if (shape.Type != MsoShapeType.msoGroup)
                {
                    continue;
                }
                foreach (Shape groupItem in shape.GroupItems)
                {
                    allShapes.Add(groupItem);
                }
            }
            return allShapes;
        }

        /// <summary>
        /// Does the shape exist in this group.
        /// </summary>
        /// <param name="shapeId">The shape id.</param>
        /// <param name="groupShape">The group shape to search.</param>
        /// <returns>True if this group contains the shape otherwise false</returns>
        public static bool IsShapeInGroup(long shapeId, Shape groupShape)
        {
            if (groupShape == null || groupShape.Type != MsoShapeType.msoGroup)
            {
                return false;
            }
            // This checks only the group's direct items and returns on the first match.
            foreach (Shape role in groupShape.GroupItems)
            {
                if (role.ID == shapeId)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Checks if the shape ids are in the same group.
        /// </summary>
        /// <param name="shapeIds">The shape ids to check.</param>
        /// <param name="shapes">All the other shapes on the sheet.</param>
        /// <returns>True if all the shape ids are in the same group otherwise false</returns>
        public static bool ShapesAreInSameGroup(List<long> shapeIds, Shapes shapes)
        {
            // Only the first group that holds any of the IDs decides the result. It returns true
            // if that group holds them all, and false if it holds only some.
            foreach (Shape topShape in shapes)
            {
                if (topShape.Type != MsoShapeType.msoGroup)
                {
                    continue;
                }

                var roleInGroup = shapeIds
                    .Where(shapeId => IsShapeInGroup(shapeId, topShape));

                // roleInGroup is a deferred query, so Any and Count each re-run IsShapeInGroup
                // over the group's items through COM.
                if (roleInGroup.Any())
                {
                    if (roleInGroup.Count() < shapeIds.Count)
                    {
                        return false;
                    }
                    break;
                }
            }
            // If no group holds any of the IDs, including when the ID list is empty, the result is
            // still true.
            return true;
        }
    }
}

using System.Collections.Generic;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Encapsulates the logic for locating a given shape within a presentation.
    /// </summary>
    public class PowerPointShapeSelector : IPowerPointShapeSelector
    {
        /// <exception cref="PowerPointNoActivePresentationException">
        ///     Thrown when <paramref name="currentPresentation"/> is <see langword="null"/>.
        /// </exception>
        /// <exception cref="PowerPointShapeNotFoundException">
        ///     Thrown when <paramref name="shapeId"/> isn't located within the specified
        ///     <paramref name="currentPresentation"/>.
        /// </exception>
        public Shape GetShapeByID(Presentation currentPresentation, int shapeId, int currentSlideId, bool findWithoutSlideId = false)
        {
            // A missing presentation is reported separately from a missing shape, as its own
            // exception type.
            if (currentPresentation == null)
            {
                throw new PowerPointNoActivePresentationException();
            }

            try
            {
                // Base on selection Determine if the active window in Outline view or in slide view.
                Slide activeSlide = null;
                try
                {
                    activeSlide = currentPresentation.Slides.FindBySlideID(currentSlideId);
                }
                catch (System.Exception) when (findWithoutSlideId)
                {
                }
                // A slide that is not found usually makes FindBySlideID throw; when findWithoutSlideId
                // is set that leads to this fallback, otherwise to the catch below.
                var anyView = activeSlide != null;

                if (anyView)
                {
                    // Standard View
                    return FindShapeRecursive(shapeId, activeSlide.Shapes);
                }
                // Outline View
                //this is a linear search of the entire presentation. we should only do the search if the slide id is not found
                if (findWithoutSlideId)
                {
                    // Visits every slide in order and returns the first match, so a duplicated
                    // shape id resolves to the lowest slide.
                    foreach (Slide sld in currentPresentation.Slides)
                    {
                        var result = FindShapeRecursive(shapeId, sld.Shapes);
                        if (result != null)
                            return result;
                    }
                }
                return null;
        }
            catch (System.Exception)
            {
                // Any COM error, including a slide id that is not found, is reported as
                // shape-not-found and the original exception is lost.
                throw new PowerPointShapeNotFoundException(shapeId);
            }
        }

        ///<summary>
        /// Recursively finds a shape in a shapes collection.
        ///</summary>
        ///<returns>
        ///   Returns the shape if found, else returns null.
        ///</returns>
        public static Shape FindShapeRecursive(int shapeId, Shapes shapes)
        {
            return FindShapeRecursiveCore(shapeId, Enumerate(shapes));
        }

        ///<summary>
        /// Recursively finds a shape in a shape group collection.
        ///</summary>
        ///<returns>
        ///   Returns the shape if found, else returns null.
        ///</returns>
        public static Shape FindShapeRecursive(int shapeId, GroupShapes groupShapes)
        {
            return FindShapeRecursiveCore(shapeId, Enumerate(groupShapes));
        }

        /// <summary>
        /// Depth-first search in collection order; a group's own id is tested before its members.
        /// An empty collection throws instead of returning null.
        /// </summary>
        private static Shape FindShapeRecursiveCore(int shapeId, IReadOnlyCollection<Shape> shapes)
        {
            if (shapes == null || shapes.Count == 0)
            {
                throw new PowerPointShapeNotFoundException(shapeId);
            }

            foreach (Shape shape in shapes)
            {
                if (shape == null)
                {
                    continue;
                }

                if (shape.Id == shapeId)
                {
                    return shape;
                }

                if (shape.Type == Microsoft.Office.Core.MsoShapeType.msoGroup)
                {
                    var shapeInGroup = FindShapeRecursive(shapeId, shape.GroupItems);
                    if (shapeInGroup != null)
                    {
                        return shapeInGroup;
                    }
                }
            }

            return null;
        }

        /// <summary>
        /// Copies the COM collection into a list so its count can be checked before searching.
        /// </summary>
        private static IReadOnlyCollection<Shape> Enumerate(Shapes shapes)
        {
            List<Shape> shapeList = new List<Shape>();
            foreach (Shape shape in shapes)
            {
                shapeList.Add(shape);
            }

            return shapeList;
        }

        private static IReadOnlyCollection<Shape> Enumerate(GroupShapes shapes)
        {
            List<Shape> shapeList = new List<Shape>();
            foreach (Shape shape in shapes)
            {
                shapeList.Add(shape);
            }

            return shapeList;
        }
    }
}

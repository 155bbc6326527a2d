/*
 * Reads the shapes on a slide's notes page and extracts every one through ShapeExtractor with the
 * given notes master, with no filtering. Returns null when the shapes collection is not available.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class NotesPageExtractor
    {
        public static NotesPage Extract(Microsoft.Office.Interop.PowerPoint.Slide interopSlide, Microsoft.Office.Interop.PowerPoint.Master notesMaster = null)
        {
            var shapes = ComSafeAccessor.TryGet(() => interopSlide.NotesPage.Shapes);
            if (shapes is null)
            {
                return null;
            }

            var notesPage = new NotesPage
            {
                Shapes = new List<Shape>(),
            };

            foreach (var shape in shapes)
            {
                // The cast is needed because enumerating the collection gives untyped items;
                // notesMaster may be null, since it defaults to null.
                var shapeResult = ShapeExtractor.Extract((Microsoft.Office.Interop.PowerPoint.Shape)shape, notesMaster);
                notesPage.Shapes.Add(shapeResult);
            }

            return notesPage;
        }
    }
}

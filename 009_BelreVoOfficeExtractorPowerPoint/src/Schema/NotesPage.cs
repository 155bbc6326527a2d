/*
 * A notes page, held only as the list of its shapes.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema
{
    using System.Collections.Generic;

    public class NotesPage
    {
        public IList<Shape> Shapes { get; set; }
    }
}

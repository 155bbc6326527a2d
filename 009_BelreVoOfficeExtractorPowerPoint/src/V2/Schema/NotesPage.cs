/*
 * A notes page, held only as its list of shapes.
 */
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

public class NotesPage
{
    public IList<Shape> Shapes { get; set; }
}

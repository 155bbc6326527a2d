/*
 * Produces a schema NotesPage from cached notes-page data when the query's compiled Where accepts
 * it. It returns null if the filter rejects the data or either argument is null.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class NotesPageExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.NotesPage ExtractNotesPage(ICachedNotesPage cached, NotesPageQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledNotesPageWhere filter = CompiledNotesPageWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                NotesPage populated = new NotesPage();
                
                // The page carries only its shapes, so all of its detail comes from
                // ShapesExtractor under the query's Shapes sub-query. The NotesPage itself is
                // still returned, non-null, even if that call gives null.
                populated.Shapes = ShapesExtractor.ExtractShapes(cached.Shapes, query.Shapes);


                return populated;
            }

            return null;

            
        }
    }
}

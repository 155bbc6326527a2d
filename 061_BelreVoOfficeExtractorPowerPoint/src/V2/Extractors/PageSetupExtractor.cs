/*
 * Copies page-setup values from a cached object into a schema PageSetup, field by field, as the
 * query directs. The query's compiled Where decides whether anything is returned at all. If it
 * rejects the cached data, or either argument is null, the result is null. Each of the six size,
 * numbering and orientation fields is copied only when its query flag is true.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PageSetupExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.PageSetup ExtractPageSetup(ICachedPageSetup cached, PageSetupQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledPageSetupWhere filter = CompiledPageSetupWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                PageSetup populated = new PageSetup();
                
                // For example, a query that sets only SlideWidth to true gives an output with
                // SlideWidth filled and the other five fields null.
                populated.FirstSlideNumber = (query.FirstSlideNumber == true) ? cached.FirstSlideNumber : null;

                populated.SlideWidth = (query.SlideWidth == true) ? cached.SlideWidth : null;

                populated.SlideHeight = (query.SlideHeight == true) ? cached.SlideHeight : null;

                populated.SlideSize = (query.SlideSize == true) ? cached.SlideSize : null;

                populated.SlideOrientation = (query.SlideOrientation == true) ? cached.SlideOrientation : null;

                populated.NotesOrientation = (query.NotesOrientation == true) ? cached.NotesOrientation : null;


                return populated;
            }

            return null;

            
        }
    }
}

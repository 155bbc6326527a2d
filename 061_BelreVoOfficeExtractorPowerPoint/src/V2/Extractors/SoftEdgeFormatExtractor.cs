/*
 * Copies a cached soft-edge format into a new schema SoftEdgeFormat, taking Type and Radius each
 * only when the query flags it true. It returns null when either argument is null or the query's
 * compiled Where rejects the cached format.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class SoftEdgeFormatExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.SoftEdgeFormat ExtractSoftEdgeFormat(ICachedSoftEdgeFormat cached, SoftEdgeFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledSoftEdgeFormatWhere filter = CompiledSoftEdgeFormatWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                SoftEdgeFormat populated = new SoftEdgeFormat();
                
                // A query that flags only Radius gives a SoftEdgeFormat with Type null and Radius
                // set.
                populated.Type = (query.Type == true) ? cached.Type : null;

                populated.Radius = (query.Radius == true) ? cached.Radius : null;


                return populated;
            }

            return null;

            
        }
    }
}

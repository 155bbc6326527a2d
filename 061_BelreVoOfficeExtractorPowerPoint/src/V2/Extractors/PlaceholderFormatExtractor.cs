/*
 * Turns cached placeholder data into a schema PlaceholderFormat that holds only the Type, Name and
 * ContainedType the query selects, once the query's compiled Where has accepted it.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PlaceholderFormatExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.PlaceholderFormat ExtractPlaceholderFormat(ICachedPlaceholderFormat cached, PlaceholderFormatQuery query)
        {
            // The result is null for a missing source or query, and also further down when the
            // filter rejects the data, so callers see the same outcome in both cases.
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledPlaceholderFormatWhere filter = CompiledPlaceholderFormatWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                PlaceholderFormat populated = new PlaceholderFormat();
                
                // Flags are compared with true, so an unset flag drops the field instead of
                // copying it.
                populated.Type = (query.Type == true) ? cached.Type : null;

                populated.Name = (query.Name == true) ? cached.Name : null;

                populated.ContainedType = (query.ContainedType == true) ? cached.ContainedType : null;


                return populated;
            }

            return null;

            
        }
    }
}

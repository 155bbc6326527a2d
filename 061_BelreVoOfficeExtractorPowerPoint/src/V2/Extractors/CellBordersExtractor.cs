/*
 * Turns a list of cached cell borders into result borders, dropping those that fail the query's
 * filter and nesting each border's line format through LineFormatExtractor.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class CellBordersExtractor
    {
        public static IList<CellBorder>? ExtractCellBorders(IReadOnlyList<ICachedCellBorder>? cached, CellBordersQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            // Unlike the single-object extractors, a failing filter removes one border rather than
            // nulling the whole result; if no border matches, an empty list is returned, not null.
            var compiledWhere = CompiledCellBorderWhere.From(query.Where);

            return cached
                .Where(b => compiledWhere == null || compiledWhere.Matches(b))
                .Select(b => new CellBorder
                {
                    Type = query.Type == true ? b.Type : null,
                    LineFormat = LineFormatExtractor.ExtractLineFormat(b.LineFormat, query.LineFormat)
                })
                .ToList();
        }
    }
}

/*
 * Turns cached design objects into schema Design records, filtered and shaped by a DesignsQuery.
 * Both entry points compile the query's Where clause with CompiledDesignWhere.From and treat a
 * null compiled filter as matching everything. Each design that passes the filter goes to
 * BuildDesign, which fills in only the fields the query asks for.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class DesignsExtractor
    {
        public static IList<BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Design> ExtractDesigns(IReadOnlyList<BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedDesign> designs, DesignsQuery designsQuery)
        {
            if(designsQuery == null)
            {
                return null;
            }

            if(designs == null)
            {
                return null;
            }

            // Compiled once per call rather than once per design; a null Where yields null, which
            // the filter below treats as match-all.
            CompiledDesignWhere compiledWhere = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledDesignWhere.From(designsQuery.@Where);

            return designs
                .Where(cachedDesign => compiledWhere == null || compiledWhere.Matches(cachedDesign))
                .Select(cachedDesign => BuildDesign(cachedDesign, designsQuery))
                .ToList();
        }

        /// <summary>
        /// Single-design form of ExtractDesigns. A null result means either a missing input or a
        /// design rejected by the filter, and callers cannot tell these apart.
        /// </summary>
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Design ExtractDesign(BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedDesign @cached, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries.DesignsQuery @query)
        {
            if(cached == null || query == null)
            {
                return null;
            }

            CompiledDesignWhere compiledWhere = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledDesignWhere.From(query.@Where);
            if(compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return BuildDesign(cached, query);
        }

        private static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Design BuildDesign(ICachedDesign cached, DesignsQuery query)
        {
            // Name is set only when the query's Name flag is exactly true, so null or false leave
            // it null. SlideMaster is passed on together with the nested SlideMaster query.
            return new BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Design
            {
                Name = query.@Name == true ? cached.Name : null,
                SlideMaster = MasterExtractor.ExtractMaster(cached.SlideMaster, query.@SlideMaster)
            };
        }
    }
}

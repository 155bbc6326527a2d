/*
 * Turns cached custom layouts into schema CustomLayout objects, keeping only the fields whose
 * query flag is true and dropping any layout that the query's Where filter rejects. Both entry
 * points compile the filter once, test each layout, and hand the layouts that pass to
 * BuildCustomLayout. BuildCustomLayout passes nested parts to the fill, headers/footers, shapes
 * and master extractors. Master extraction calls back into ExtractCustomLayouts, so how deep the
 * nesting goes is set by how deeply the sub-queries nest.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class CustomLayoutsExtractor
    {
        /// <summary>
        /// Extracts custom layout information from a list of cached custom layouts based on the provided query with filtering.
        /// </summary>
        /// <param name="layouts">The list of cached PowerPoint custom layouts to extract from.</param>
        /// <param name="query">The custom layouts query specifying which fields to extract.</param>
        /// <returns>A list of custom layout objects containing the extracted custom layout information.</returns>
        public static IList<CustomLayout> ExtractCustomLayouts(
            IReadOnlyList<ICachedCustomLayout> layouts,
            CustomLayoutsQuery query)
        {

            // A null list or query gives null rather than an empty list, so callers can tell "not
            // requested" apart from "no layouts".
            if (layouts == null || query == null)
            {
                return null;
            }

            // The filter is compiled once here and then reused for every layout, instead of being
            // rebuilt on each Matches call.
            CompiledCustomLayoutWhere compiledWhere = CompiledCustomLayoutWhere.From(query.Where);

            // A null compiled filter lets every layout through. Input order is kept, and the
            // result is a new list.
            return layouts.Where(cached => compiledWhere == null || compiledWhere.Matches(cached))
                        .Select(cached => BuildCustomLayout(cached, query))
                        .ToList();
        }

        internal static CustomLayout ExtractCustomLayout(
            ICachedCustomLayout cached,
            CustomLayoutsQuery query)
        {

            // Returns null both for missing input and for a layout the filter rejects, so callers
            // cannot tell the two cases apart.
            if (cached == null || query == null )
            {
                return null;
            }

            CompiledCustomLayoutWhere compiledWhere = CompiledCustomLayoutWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            return BuildCustomLayout(cached, query);
        }

        /// <summary>
        /// Only a flag equal to true copies a value. A flag that is null or false leaves the
        /// property null. For example, Height = null in the query yields Height = null in the
        /// output even when the cached height is 720.
        /// </summary>
        private static CustomLayout BuildCustomLayout(
            ICachedCustomLayout cached,
            CustomLayoutsQuery query)
        {
            // ParentMaster recursion ends when query.ParentMaster is null, because ExtractMaster
            // returns null for a null query.
            return new CustomLayout()
            {
                Name = query.Name == true ? cached.Name : null,
                Height = query.Height == true ? cached.Height : (float?)null,
                Width = query.Width == true ? cached.Width : (float?)null,
                MatchingName = query.MatchingName == true ? cached.MatchingName : null,
                Preserved = query.Preserved == true ? cached.Preserved : (bool?)null,
                DisplayMasterShapes = query.DisplayMasterShapes == true ? cached.DisplayMasterShapes : (bool?)null,
                FollowMasterBackground = query.FollowMasterBackground == true ? cached.FollowMasterBackground : (bool?)null,
                Background = FillFormatExtractor.ExtractFillFormat(cached.Background, query.Background),
                HeadersFooters = HeadersFootersExtractor.ExtractHeadersFooters(cached.HeadersFooters, query.HeadersFooters),
                Shapes = ShapesExtractor.ExtractShapes(cached.Shapes, query.Shapes),
                ParentMaster = MasterExtractor.ExtractMaster(cached.ParentMaster, query.ParentMaster)
            };
        }
    }
}

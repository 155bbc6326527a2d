/*
 * Builds a schema Master from a cached master, filtered by the compiled Where and limited to the
 * requested fields. Each nested part is built by its own extractor with the matching sub-query.
 */
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class MasterExtractor
    {
        internal static Master ExtractMaster(
            ICachedMaster cached,
            MasterQuery query)
        {

            // Returning null for a null query is what stops the mutual recursion between master
            // and custom layout extraction.
            if (cached == null || query == null )
            {
                return null;
            }

            CompiledMasterWhere compiledWhere = CompiledMasterWhere.From(query.Where);

            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }

            // CustomLayouts passes through CustomLayoutsExtractor, whose layouts can again ask for
            // ParentMaster, so the depth follows how the queries nest.
            return new Master()
            {
                Name = query.Name == true ? cached.Name : null,
                Shapes = ShapesExtractor.ExtractShapes(cached.Shapes, query.Shapes),
                CustomLayouts = CustomLayoutsExtractor.ExtractCustomLayouts(cached.CustomLayouts, query.CustomLayouts),
                TextStyles = TextStylesExtractor.ExtractTextStyles(cached.TextStyles, query.TextStyles),
                FontScheme = FontSchemeExtractor.ExtractFontScheme(cached.FontScheme, query.FontScheme),
                ColorScheme = ColorSchemeExtractor.ExtractColorScheme(cached.ColorScheme, query.ColorScheme)
            };
        }
    }
}

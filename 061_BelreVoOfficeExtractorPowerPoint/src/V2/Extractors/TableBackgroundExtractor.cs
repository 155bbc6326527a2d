/*
 * Turns a cached table background into a TableBackground only when both the background and a query
 * are present and the query's compiled where-filter, if there is one, accepts it. Fill, picture,
 * reflection and shadow each go to their own extractor together with the matching sub-query.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extensions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Directories;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Utilities;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Extracts an Interop <see cref="ICachedTableBackground"/> to a <see cref="TableBackground"/>.
    /// </summary>
    public static class TableBackgroundExtractor
    {
        internal static TableBackground? ExtractTableBackground(ICachedTableBackground? cached, TableBackgroundQuery? query)
        {
            if (cached == null || query == null)
                return null;

            // A null compiled filter means nothing is filtered out. A background the filter
            // rejects yields null, not an empty object.
            var compiledWhere = CompiledTableBackgroundWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
                return null;
            
            // Each part is paired with the sub-query of the same name, so the result mirrors the
            // shape of the query.
            var extracted = new TableBackground
            {
                Fill = FillFormatExtractor.ExtractFillFormat(cached.Fill, query.Fill),
                Picture = PictureFormatExtractor.ExtractPictureFormat(cached.Picture, query.Picture),
                Reflection = ReflectionFormatExtractor.ExtractReflectionFormat(cached.Reflection, query.Reflection),
                Shadow = ShadowFormatExtractor.ExtractShadowFormat(cached.Shadow, query.Shadow)
            };

            return extracted;
        }
    }
}

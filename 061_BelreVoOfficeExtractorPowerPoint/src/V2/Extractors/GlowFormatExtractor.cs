/*
 * Turns a cached glow into a GlowFormat holding only the fields a GlowFormatQuery requests,
 * returning null when either input is null or the query's compiled Where filter rejects the glow.
 */
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    #region Using Directives

    using PowerPoint.Core.V2.Schema;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
    using PowerPoint.OfficeInterop.V2.Querying.Queries;
    using System.Linq;

    #endregion

    public static class GlowFormatExtractor
    {
        internal static GlowFormat ExtractGlowFormat(ICachedGlowFormat cached, GlowFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledGlowFormatWhere.From(query.Where);
            if (compiledWhere != null)
            {
                if (!compiledWhere.Matches(cached))
                {
                    return null;
                }
            }

            var glowFormat = new GlowFormat();

            // Radius and Transparency are copied only when their flags equal true and stay null
            // otherwise; the colour goes through ColorFormatExtractor with the query's Color
            // sub-query.
            glowFormat.Radius = query.Radius == true ? cached.Radius : default(float?);
            glowFormat.Transparency = query.Transparency == true ? cached.Transparency : default(float?);
            glowFormat.Color = ColorFormatExtractor.ExtractColorFormat(cached.Color, query.Color);

            return glowFormat;
        }
    }
}

/*
 * Produces a ReflectionFormat from a cached reflection containing only the scalar fields the
 * ReflectionFormatQuery selects. It has no nested colour or list parts, so it calls no other
 * extractor.
 */
using System;
using System.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    #region Using Directives

    using PowerPoint.Core.Schema.Enums;
    using PowerPoint.Core.V2.Schema;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions;
    using PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
    using PowerPoint.OfficeInterop.V2.Querying.Queries;
    using System.Linq;

    #endregion

    public static class ReflectionFormatExtractor
    {
        internal static ReflectionFormat ExtractReflectionFormat(ICachedReflectionFormat cached, ReflectionFormatQuery query)
        {
            // A null input on either side, or a Where filter that the cached reflection fails,
            // makes the result null; a null compiled filter lets any reflection through.
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledReflectionFormatWhere.From(query.Where);
            if (compiledWhere != null)
            {
                if (!compiledWhere.Matches(cached))
                {
                    return null;
                }
            }

            var reflectionFormat = new ReflectionFormat();

            // A field is copied when its flag equals true and is null otherwise; with only Size
            // and Blur requested, Type, Transparency and Offset come back null.
            reflectionFormat.Type = query.Type == true ? cached.Type : default(ReflectionType?);
            reflectionFormat.Transparency = query.Transparency == true ? cached.Transparency : default(float?);
            reflectionFormat.Size = query.Size == true ? cached.Size : default(float?);
            reflectionFormat.Blur = query.Blur == true ? cached.Blur : default(float?);
            reflectionFormat.Offset = query.Offset == true ? cached.Offset : default(float?);

            return reflectionFormat;
        }
    }
}

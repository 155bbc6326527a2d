/*
 * Builds a ShadowFormat from a cached shadow, keeping only the fields a ShadowFormatQuery selects.
 * The query's Where is compiled and tested before anything is copied. A shadow that fails that
 * test yields null, as does a null cache or query. The single colour, ForeColor, is delegated to
 * ColorFormatExtractor with its own sub-query.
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

    public static class ShadowFormatExtractor
    {
        internal static ShadowFormat ExtractShadowFormat(ICachedShadowFormat cached, ShadowFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            // When From returns null, the shadow is taken without any condition.
            var compiledWhere = CompiledShadowFormatWhere.From(query.Where);
            if (compiledWhere != null)
            {
                if (!compiledWhere.Matches(cached))
                {
                    return null;
                }
            }

            var shadowFormat = new ShadowFormat();

            // Every scalar flag is compared to true, so null and false both leave the field null.
            // OffsetX and OffsetY have separate flags, so asking only for OffsetX returns OffsetY
            // as null.
            shadowFormat.Visible = query.Visible == true ? cached.Visible : default(bool?);
            shadowFormat.Style = query.Style == true ? cached.Style : default(ShadowStyle?);
            shadowFormat.Type = query.Type == true ? cached.Type : default(ShadowType?);
            shadowFormat.Transparency = query.Transparency == true ? cached.Transparency : default(float?);
            shadowFormat.Size = query.Size == true ? cached.Size : default(float?);
            shadowFormat.Blur = query.Blur == true ? cached.Blur : default(float?);
            shadowFormat.OffsetX = query.OffsetX == true ? cached.OffsetX : default(float?);
            shadowFormat.OffsetY = query.OffsetY == true ? cached.OffsetY : default(float?);
            shadowFormat.RotateWithShape = query.RotateWithShape == true ? cached.RotateWithShape : default(bool?);
            shadowFormat.Obscured = query.Obscured == true ? cached.Obscured : default(bool?);

            // Only a fore colour is extracted here, and what it contains follows the ForeColor
            // sub-query.
            shadowFormat.ForeColor = ColorFormatExtractor.ExtractColorFormat(cached.ForeColor, query.ForeColor);

            return shadowFormat;
        }
    }
}

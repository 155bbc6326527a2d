/*
 * Builds a FillFormat result from a cached fill by copying only the properties a FillFormatQuery
 * asks for. The query's Where filter is compiled and checked first, so a fill that fails it yields
 * null rather than an empty object. Scalar fields are copied directly. The fore and back colours
 * and the gradient stops go to ColorFormatExtractor and GradientStopsExtractor with their own
 * sub-queries, so nested parts follow the same select-and-filter pattern.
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

    public static class FillFormatExtractor
    {
        /// <summary>
        /// Returns null when either argument is null, so a missing sub-query or a missing cached
        /// fill simply produces no fill.
        /// </summary>
        internal static FillFormat ExtractFillFormat(ICachedFillFormat cached, FillFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            // When From yields null there is no filter and any cached fill passes; otherwise a
            // failed match drops the whole fill, nested colours and stops included.
            var compiledWhere = CompiledFillFormatWhere.From(query.Where);
            if (compiledWhere != null)
            {
                if (!compiledWhere.Matches(cached))
                {
                    return null;
                }
            }

            var fillFormat = new FillFormat();

            // Each field is copied only when its query flag compares equal to true; a false or
            // null flag leaves it null. For example, a query with Type set to true and Visible
            // left unset returns Type from the cache and Visible as null, so unrequested data and
            // empty data both show as null.
            fillFormat.Type = query.Type == true ? cached.Type : default(FillType?);
            fillFormat.Visible = query.Visible == true ? cached.Visible : default(bool?);
            fillFormat.Transparency = query.Transparency == true ? cached.Transparency : default(float?);
            fillFormat.RotateWithShape = query.RotateWithShape == true ? cached.RotateWithShape : default(bool?);
            fillFormat.Pattern = query.Pattern == true ? cached.Pattern : default(PatternType?);

            fillFormat.GradientColorType = query.GradientColorType == true ? cached.GradientColorType : default(GradientColorType?);
            fillFormat.GradientStyle = query.GradientStyle == true ? cached.GradientStyle : default(GradientStyleType?);
            fillFormat.GradientVariant = query.GradientVariant == true ? cached.GradientVariant : default(int?);
            fillFormat.GradientAngle = query.GradientAngle == true ? cached.GradientAngle : default(float?);
            fillFormat.TextureName = query.TextureName == true ? cached.TextureName : default(string);
            fillFormat.TextureType = query.TextureType == true ? cached.TextureType : default(TextureType?);
            fillFormat.TextureAlignment = query.TextureAlignment == true ? cached.TextureAlignment : default(TextureAlignment?);
            fillFormat.TextureOffsetX = query.TextureOffsetX == true ? cached.TextureOffsetX : default(float?);
            fillFormat.TextureOffsetY = query.TextureOffsetY == true ? cached.TextureOffsetY : default(float?);
            fillFormat.TextureHorizontalScale = query.TextureHorizontalScale == true ? cached.TextureHorizontalScale : default(float?);
            fillFormat.TextureVerticalScale = query.TextureVerticalScale == true ? cached.TextureVerticalScale : default(float?);
            fillFormat.TextureTile = query.TextureTile == true ? cached.TextureTile : default(bool?);

            // No flag on this query gates the nested parts; each is selected and filtered by its
            // own extractor using the sub-query passed here.
            fillFormat.ForeColor = ColorFormatExtractor.ExtractColorFormat(cached.ForeColor, query.ForeColor);
            fillFormat.BackColor = ColorFormatExtractor.ExtractColorFormat(cached.BackColor, query.BackColor);
            fillFormat.GradientStops = GradientStopsExtractor.ExtractGradientStops(cached.GradientStops, query.GradientStops);

            return fillFormat;
        }
    }
}

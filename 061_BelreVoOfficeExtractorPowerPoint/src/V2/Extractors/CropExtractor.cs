/*
 * Builds a Crop result from a cached crop, copying each picture-offset, picture-size and
 * shape-position value only when its query flag is true. PictureFormatExtractor calls it for the
 * Crop nested inside a picture format.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class CropExtractor
    {
        internal static Crop? ExtractCrop(ICachedCrop? cached, CropQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledCropWhere.From(query.Where);
            // When the filter rejects the crop, null is returned and nothing is copied.
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // Unrequested values stay null, so ShapeLeft = true alone yields an object with only
            // ShapeLeft set and the other seven values null.
            var crop = new Crop
            {
                PictureOffsetX = query.PictureOffsetX == true ? cached.PictureOffsetX : null,
                PictureOffsetY = query.PictureOffsetY == true ? cached.PictureOffsetY : null,
                PictureWidth = query.PictureWidth == true ? cached.PictureWidth : null,
                PictureHeight = query.PictureHeight == true ? cached.PictureHeight : null,
                ShapeLeft = query.ShapeLeft == true ? cached.ShapeLeft : null,
                ShapeTop = query.ShapeTop == true ? cached.ShapeTop : null,
                ShapeWidth = query.ShapeWidth == true ? cached.ShapeWidth : null,
                ShapeHeight = query.ShapeHeight == true ? cached.ShapeHeight : null
            };
            return crop;
        }
    }
}

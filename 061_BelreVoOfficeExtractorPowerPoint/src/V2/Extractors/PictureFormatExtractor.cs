/*
 * Extracts requested picture-format properties from a cached picture format and nests a Crop built
 * by CropExtractor. The format's own filter decides whether any result exists; the crop query's
 * filter only decides whether Crop is filled.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PictureFormatExtractor
    {
        internal static PictureFormat? ExtractPictureFormat(ICachedPictureFormat? cached, PictureFormatQuery? query)
        {
            if (cached == null || query == null)
            {
                return null;
            }
            var compiledWhere = CompiledPictureFormatWhere.From(query.Where);
            if (compiledWhere != null && !compiledWhere.Matches(cached))
            {
                return null;
            }
            // The flat properties use the same true-only selection as the other extractors:
            // CropLeft = true with CropTop unset copies just CropLeft.
            var pictureFormat = new PictureFormat
            {
                Brightness = query.Brightness == true ? cached.Brightness : null,
                Contrast = query.Contrast == true ? cached.Contrast : null,
                CropLeft = query.CropLeft == true ? cached.CropLeft : null,
                CropTop = query.CropTop == true ? cached.CropTop : null,
                CropRight = query.CropRight == true ? cached.CropRight : null,
                CropBottom = query.CropBottom == true ? cached.CropBottom : null,
                ColorType = query.ColorType == true ? cached.ColorType : null,
                TransparencyColor = query.TransparencyColor == true ? cached.TransparencyColor : null,
                TransparentBackground = query.TransparentBackground == true ? cached.TransparentBackground : null
            };
            // Set only for a format that passed its filter; Crop is null when the cached crop or
            // crop query is missing or the crop filter rejects it, while the other properties
            // stay.
            pictureFormat.Crop = CropExtractor.ExtractCrop(cached.Crop, query.Crop);
            return pictureFormat;
        }
    }
}

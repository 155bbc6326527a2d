/*
 * Maps the Office interop picture color type onto the extractor's schema enum with the same member
 * names. It uses one case per named value and a single fallback for anything else, keeps no state,
 * and can be called in any order.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using Microsoft.Office.Core;

    /// <summary>
    /// Enumeration converter for following enums:
    ///  - <see cref="MsoPictureColorType"/>
    /// </summary>
    internal static class PictureEnumConverter
    {
        /// <summary>
        /// Gets the <see cref="Schema.Enums.PictureColorType"/>.
        /// </summary>
        /// <param name="pictureFormatColorType">The picture format color type.</param>
        /// <returns>Converted Enum.</returns>
        internal static Schema.Enums.PictureColorType ConvertPictureColorType(MsoPictureColorType pictureFormatColorType)
        {
            Schema.Enums.PictureColorType result;
            // Cases match enum members, not numbers, so the schema enum's underlying values need
            // not equal the interop ones.
            switch (pictureFormatColorType)
            {
                // The mixed value keeps its own schema member instead of being folded into the
                // fallback.
                case MsoPictureColorType.msoPictureMixed:
                    result = Schema.Enums.PictureColorType.msoPictureMixed;   
                    break;

                case MsoPictureColorType.msoPictureAutomatic:
                    result = Schema.Enums.PictureColorType.msoPictureAutomatic;
                    break;

                case MsoPictureColorType.msoPictureGrayscale:
                    result = Schema.Enums.PictureColorType.msoPictureGrayscale;
                    break;

                case MsoPictureColorType.msoPictureBlackAndWhite:
                    result = Schema.Enums.PictureColorType.msoPictureBlackAndWhite;
                    break;

                case MsoPictureColorType.msoPictureWatermark:
                    result = Schema.Enums.PictureColorType.msoPictureWatermark;
                    break;

                // Any value without a case, such as an integer cast to the enum that names no
                // member, becomes msoPictureColorTypeNone, so the method never throws.
                default:
                    result = Schema.Enums.PictureColorType.msoPictureColorTypeNone;
                    break;
            }

            return result;
        }
    }
}

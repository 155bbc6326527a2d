using Cropping = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Crop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Class to extract information from the supplied Microsoft.Office.Core.Crop COM interop object
    /// </summary>
    internal static class CropExtractor
    {
        /// <summary>
        /// Extracts information from the supplied Microsoft.Office.Core.Crop COM interop object
        /// </summary>
        /// <param name="interopCrop">The COM interop object to convert into a Crop DTO</param>
        /// <returns>The supplied Microsoft.Office.Core.Crop as a Crop. Null if interopCrop is null</returns>
        public static Cropping Extract(Microsoft.Office.Core.Crop interopCrop)
        {
            // A null crop gives null rather than a Crop with all values empty.
            if (interopCrop == null)
            {
                return null;
            }

            // Each offset and size is read separately, so one failed read leaves only that value
            // null while the other values are still filled in.
            return new Cropping
                   {
                       PictureOffsetX = ComSafeAccessor.TryGetAsNullable(() => interopCrop.PictureOffsetX),
                       PictureOffsetY = ComSafeAccessor.TryGetAsNullable(() => interopCrop.PictureOffsetY),
                       PictureWidth = ComSafeAccessor.TryGetAsNullable(() => interopCrop.PictureWidth),
                       PictureHeight = ComSafeAccessor.TryGetAsNullable(() => interopCrop.PictureHeight),
                       ShapeLeft = ComSafeAccessor.TryGetAsNullable(() => interopCrop.ShapeLeft),
                       ShapeTop = ComSafeAccessor.TryGetAsNullable(() => interopCrop.ShapeTop),
                       ShapeWidth = ComSafeAccessor.TryGetAsNullable(() => interopCrop.ShapeWidth),
                       ShapeHeight = ComSafeAccessor.TryGetAsNullable(() => interopCrop.ShapeHeight),
                   };
        }
    }
}

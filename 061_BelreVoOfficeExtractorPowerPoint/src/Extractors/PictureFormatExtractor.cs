/*
 * Converts PowerPoint picture formatting into the schema PictureFormat. Each property is read
 * through ComSafeAccessor, so each field is filled or left null independently. The
 * table-background overload forwards its Picture object to the main overload inside a guarded
 * call.
 */
using System;
using InteropPowerPoint = Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    internal static class PictureFormatExtractor
    {
        /// <summary>
        /// Extract PictureFormat from Office's PictureFormat interface.
        /// </summary>
        /// <param name="pictureFormat"></param>
        /// <returns></returns>
        public static PictureFormat Extract(InteropPowerPoint.PictureFormat pictureFormat)
        {
            // A null interop object yields a null result, which the table-background overload
            // relies on when a background has no picture.
            if (pictureFormat == null)
            {
                return null;
            }
            // Crop is taken twice: as a nested object built by CropExtractor, and as four flat
            // edge values. Both are kept side by side. The color type is converted only when the
            // read returned a value.
            PictureFormat pictureFormatResult = new PictureFormat
            {
                Brightness = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.Brightness),
                Contrast = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.Contrast),
                Crop = CropExtractor.Extract(ComSafeAccessor.TryGet(() => pictureFormat.Crop)),
                CropLeft = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.CropLeft),
                CropTop = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.CropTop),
                CropRight = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.CropRight),
                CropBottom = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.CropBottom),
                ColorType = ComSafeAccessor
                    .TryGetAsNullable(() => pictureFormat.ColorType)
                    .ConvertIfHasValue(PictureEnumConverter.ConvertPictureColorType)
            };

            // The interop color is an int and the schema stores a float, so a present value is
            // cast, while a null read stays null.
            int? transparencyColor = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.TransparencyColor);
            pictureFormatResult.TransparencyColor = transparencyColor.ConvertIfHasValue(x => (float)x);

            // A null read stays null, msoTrue becomes true, and any other state becomes false.
            Microsoft.Office.Core.MsoTriState? transparentBackground = ComSafeAccessor.TryGetAsNullable(() => pictureFormat.TransparentBackground);
            pictureFormatResult.TransparentBackground = transparentBackground?.Equals(Microsoft.Office.Core.MsoTriState.msoTrue);

            return pictureFormatResult;
        }

        /// <summary>
        /// Extract PictureFormat from Office's TableBackground interface.
        /// </summary>
        /// <param name="interopTableBackground"></param>
        /// <returns></returns>
        internal static PictureFormat Extract(InteropPowerPoint.TableBackground interopTableBackground)
        {
            // A null background passes null through ?. into the PictureFormat overload, which
            // returns null. The whole call is wrapped in ComSafeAccessor.TryGet, so the Picture
            // read and the nested extraction share one guard.
            return ComSafeAccessor.TryGet(() => Extract(interopTableBackground?.Picture));
        }
    }
}

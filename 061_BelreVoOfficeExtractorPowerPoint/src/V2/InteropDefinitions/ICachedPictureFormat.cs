#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedPictureFormat interface.
    /// </summary>
    public interface ICachedPictureFormat
    {
        /// <summary>
        /// Element (readonly)
        /// Type: PictureFormat (PowerPoint)
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.PictureFormat Element { get; }

        /// <summary>
        /// Checks if Brightness is not None.
        /// </summary>
        bool TryGetBrightness(out Nullable<float> value);

        /// <summary>
        /// Brightness (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Brightness { get; }

        /// <summary>
        /// Checks if Contrast is not None.
        /// </summary>
        bool TryGetContrast(out Nullable<float> value);

        /// <summary>
        /// Contrast (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Contrast { get; }

        /// <summary>
        /// Checks if CropLeft is not None.
        /// </summary>
        bool TryGetCropLeft(out Nullable<float> value);

        /// <summary>
        /// CropLeft (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> CropLeft { get; }

        /// <summary>
        /// Checks if CropTop is not None.
        /// </summary>
        bool TryGetCropTop(out Nullable<float> value);

        /// <summary>
        /// CropTop (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> CropTop { get; }

        /// <summary>
        /// Checks if CropRight is not None.
        /// </summary>
        bool TryGetCropRight(out Nullable<float> value);

        /// <summary>
        /// CropRight (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> CropRight { get; }

        /// <summary>
        /// Checks if CropBottom is not None.
        /// </summary>
        bool TryGetCropBottom(out Nullable<float> value);

        /// <summary>
        /// CropBottom (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> CropBottom { get; }

        /// <summary>
        /// Checks if ColorType is not None.
        /// </summary>
        bool TryGetColorType(out Nullable<PictureColorType> value);

        /// <summary>
        /// ColorType (read-write)
        /// Type: PictureColorType
        /// </summary>
        Nullable<PictureColorType> ColorType { get; }

        /// <summary>
        /// Checks if TransparencyColor is not None.
        /// </summary>
        bool TryGetTransparencyColor(out string value);

        /// <summary>
        /// TransparencyColor (readonly)
        /// Type: String
        /// </summary>
        string TransparencyColor { get; }

        /// <summary>
        /// Checks if TransparentBackground is not None.
        /// </summary>
        bool TryGetTransparentBackground(out Nullable<bool> value);

        /// <summary>
        /// TransparentBackground (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> TransparentBackground { get; }

        /// <summary>
        /// Checks if Crop is not None.
        /// </summary>
        bool TryGetCrop(out Crop value);

        /// <summary>
        /// Crop (readonly)
        /// Type: ICachedCrop
        /// </summary>
        ICachedCrop Crop { get; }
    }
}
#pragma warning restore CS1591

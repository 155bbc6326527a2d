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
    /// ICachedShadowFormat interface.
    /// </summary>
    public interface ICachedShadowFormat
    {
        /// <summary>
        /// Checks if Visible is not None.
        /// </summary>
        bool TryGetVisible(out Nullable<bool> value);

        /// <summary>
        /// Visible (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Visible { get; }

        /// <summary>
        /// Checks if Style is not None.
        /// </summary>
        bool TryGetStyle(out Nullable<ShadowStyle> value);

        /// <summary>
        /// Style (read-write)
        /// Type: ShadowStyle
        /// </summary>
        Nullable<ShadowStyle> Style { get; }

        /// <summary>
        /// Checks if Type is not None.
        /// </summary>
        bool TryGetType(out Nullable<ShadowType> value);

        /// <summary>
        /// Type (readonly)
        /// Type: ShadowType
        /// </summary>
        Nullable<ShadowType> Type { get; }

        /// <summary>
        /// Checks if Transparency is not None.
        /// </summary>
        bool TryGetTransparency(out Nullable<float> value);

        /// <summary>
        /// Transparency (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Transparency { get; }

        /// <summary>
        /// Checks if Size is not None.
        /// </summary>
        bool TryGetSize(out Nullable<float> value);

        /// <summary>
        /// Size (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Size { get; }

        /// <summary>
        /// Checks if Blur is not None.
        /// </summary>
        bool TryGetBlur(out Nullable<float> value);

        /// <summary>
        /// Blur (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Blur { get; }

        /// <summary>
        /// Checks if OffsetX is not None.
        /// </summary>
        bool TryGetOffsetX(out Nullable<float> value);

        /// <summary>
        /// OffsetX (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> OffsetX { get; }

        /// <summary>
        /// Checks if OffsetY is not None.
        /// </summary>
        bool TryGetOffsetY(out Nullable<float> value);

        /// <summary>
        /// OffsetY (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> OffsetY { get; }

        /// <summary>
        /// Checks if RotateWithShape is not None.
        /// </summary>
        bool TryGetRotateWithShape(out Nullable<bool> value);

        /// <summary>
        /// RotateWithShape (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> RotateWithShape { get; }

        /// <summary>
        /// Checks if Obscured is not None.
        /// </summary>
        bool TryGetObscured(out Nullable<bool> value);

        /// <summary>
        /// Obscured (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Obscured { get; }

        /// <summary>
        /// ForeColor (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat ForeColor { get; }
    }
}
#pragma warning restore CS1591

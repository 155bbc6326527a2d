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
    /// ICachedReflectionFormat interface.
    /// </summary>
    public interface ICachedReflectionFormat
    {
        /// <summary>
        /// Element (readonly)
        /// Type: ReflectionFormat (Microsoft.Office.Core)
        /// </summary>
        ReflectionFormat Element { get; }

        /// <summary>
        /// Checks if Type is not None.
        /// </summary>
        bool TryGetType(out Nullable<ReflectionType> value);

        /// <summary>
        /// Type (read-write)
        /// Type: ReflectionType
        /// </summary>
        Nullable<ReflectionType> Type { get; }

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
        /// Checks if Offset is not None.
        /// </summary>
        bool TryGetOffset(out Nullable<float> value);

        /// <summary>
        /// Offset (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Offset { get; }
    }
}
#pragma warning restore CS1591

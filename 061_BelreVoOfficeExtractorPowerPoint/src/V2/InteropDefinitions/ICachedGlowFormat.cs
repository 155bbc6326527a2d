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
    /// ICachedGlowFormat interface.
    /// </summary>
    public interface ICachedGlowFormat
    {
        /// <summary>
        /// Element (readonly)
        /// Type: GlowFormat (Microsoft.Office.Core)
        /// </summary>
        GlowFormat Element { get; }

        /// <summary>
        /// Checks if Radius is not None.
        /// </summary>
        bool TryGetRadius(out Nullable<float> value);

        /// <summary>
        /// Radius (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Radius { get; }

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
        /// Checks if Color is not None.
        /// </summary>
        bool TryGetColor(out Microsoft.Office.Core.ColorFormat value);

        /// <summary>
        /// Color (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat Color { get; }
    }
}
#pragma warning restore CS1591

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
    /// ICachedGradientStop interface.
    /// </summary>
    public interface ICachedGradientStop
    {
        /// <summary>
        /// Element (readonly)
        /// Type: GradientStop (Microsoft.Office.Core)
        /// </summary>
        GradientStop Element { get; }

        /// <summary>
        /// Checks if Position is not None.
        /// </summary>
        bool TryGetPosition(out Nullable<float> value);

        /// <summary>
        /// Position (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> Position { get; }

        /// <summary>
        /// Checks if Transparency is not None.
        /// </summary>
        bool TryGetTransparency(out Nullable<float> value);

        /// <summary>
        /// Transparency (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> Transparency { get; }

        /// <summary>
        /// Checks if Color is not None.
        /// </summary>
        bool TryGetColor(out Microsoft.Office.Core.ColorFormat value);

        /// <summary>
        /// Color (readonly)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat Color { get; }
    }
}
#pragma warning restore CS1591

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
    /// ICachedPresentationFont interface.
    /// </summary>
    public interface ICachedPresentationFont
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Font (PowerPoint)
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.Font Element { get; }

        /// <summary>
        /// Checks if Name is not None.
        /// </summary>
        bool TryGetName(out string value);

        /// <summary>
        /// Name (readonly)
        /// Type: String
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Checks if Embedded is not None.
        /// </summary>
        bool TryGetEmbedded(out Nullable<bool> value);

        /// <summary>
        /// Embedded (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Embedded { get; }
    }
}
#pragma warning restore CS1591

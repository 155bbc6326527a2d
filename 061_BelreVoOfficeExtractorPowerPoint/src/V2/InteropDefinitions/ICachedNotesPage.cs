#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedNotesPage interface.
    /// </summary>
    public interface ICachedNotesPage
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Slide (PowerPoint)
        /// </summary>
        Slide Element { get; }

        /// <summary>
        /// Shapes (readonly)
        /// Type: List of ICachedShape
        /// </summary>
        IReadOnlyList<ICachedShape> Shapes { get; }
    }
}
#pragma warning restore CS1591

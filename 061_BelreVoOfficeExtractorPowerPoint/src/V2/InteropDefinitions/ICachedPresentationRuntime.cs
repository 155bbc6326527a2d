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
    /// ICachedPresentationRuntime interface.
    /// </summary>
    public interface ICachedPresentationRuntime
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Presentation (PowerPoint)
        /// </summary>
        Presentation Element { get; }

        /// <summary>
        /// Checks if OpenPresentationId is not None.
        /// </summary>
        bool TryGetOpenPresentationId(out string value);

        /// <summary>
        /// OpenPresentationId (readonly)
        /// Type: String
        /// </summary>
        string OpenPresentationId { get; }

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
        /// Checks if Saved is not None.
        /// </summary>
        bool TryGetSaved(out Nullable<bool> value);

        /// <summary>
        /// Saved (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Saved { get; }

        /// <summary>
        /// Checks if ReadOnly is not None.
        /// </summary>
        bool TryGetReadOnly(out Nullable<bool> value);

        /// <summary>
        /// ReadOnly (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> ReadOnly { get; }

        /// <summary>
        /// Checks if Application is not None.
        /// </summary>
        bool TryGetApplication(out Microsoft.Office.Interop.PowerPoint.Application value);

        /// <summary>
        /// Application (readonly)
        /// Type: ICachedApplication
        /// </summary>
        ICachedApplication Application { get; }

        /// <summary>
        /// Checks if SlideShowWindow is not None.
        /// </summary>
        bool TryGetSlideShowWindow(out SlideShowWindow value);

        /// <summary>
        /// SlideShowWindow (readonly)
        /// Type: ICachedSlideShowWindow
        /// </summary>
        ICachedSlideShowWindow SlideShowWindow { get; }

        /// <summary>
        /// Windows (readonly)
        /// Type: List of ICachedWindow
        /// </summary>
        IReadOnlyList<ICachedWindow> Windows { get; }
    }
}
#pragma warning restore CS1591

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
    /// ICachedPresentationSource interface.
    /// </summary>
    public interface ICachedPresentationSource
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Presentation (PowerPoint)
        /// </summary>
        Presentation Element { get; }

        /// <summary>
        /// Checks if FullName is not None.
        /// </summary>
        bool TryGetFullName(out string value);

        /// <summary>
        /// FullName (readonly)
        /// Type: String
        /// </summary>
        string FullName { get; }

        /// <summary>
        /// Checks if Path is not None.
        /// </summary>
        bool TryGetPath(out string value);

        /// <summary>
        /// Path (readonly)
        /// Type: String
        /// </summary>
        string Path { get; }
    }
}
#pragma warning restore CS1591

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
    /// ICachedSection interface.
    /// </summary>
    public interface ICachedSection
    {
        /// <summary>
        /// Element (readonly)
        /// Type: SectionProxy (BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers)
        /// </summary>
        SectionProxy Element { get; }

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
        /// Checks if SlidesCount is not None.
        /// </summary>
        bool TryGetSlidesCount(out Nullable<int> value);

        /// <summary>
        /// SlidesCount (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> SlidesCount { get; }

        /// <summary>
        /// Checks if FirstSlideIndex is not None.
        /// </summary>
        bool TryGetFirstSlideIndex(out Nullable<int> value);

        /// <summary>
        /// FirstSlideIndex (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> FirstSlideIndex { get; }
    }
}
#pragma warning restore CS1591

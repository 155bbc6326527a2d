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
    /// ICachedHeadersFooters interface.
    /// </summary>
    public interface ICachedHeadersFooters
    {
        /// <summary>
        /// Element (readonly)
        /// Type: HeadersFooters (PowerPoint)
        /// </summary>
        HeadersFooters Element { get; }

        /// <summary>
        /// Checks if DisplayOnTitleSlide is not None.
        /// </summary>
        bool TryGetDisplayOnTitleSlide(out Nullable<bool> value);

        /// <summary>
        /// DisplayOnTitleSlide (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> DisplayOnTitleSlide { get; }

        /// <summary>
        /// Checks if Header is not None.
        /// </summary>
        bool TryGetHeader(out HeaderFooter value);

        /// <summary>
        /// Header (readonly)
        /// Type: ICachedHeaderFooter
        /// </summary>
        ICachedHeaderFooter Header { get; }

        /// <summary>
        /// Checks if Footer is not None.
        /// </summary>
        bool TryGetFooter(out HeaderFooter value);

        /// <summary>
        /// Footer (readonly)
        /// Type: ICachedHeaderFooter
        /// </summary>
        ICachedHeaderFooter Footer { get; }

        /// <summary>
        /// Checks if DateAndTime is not None.
        /// </summary>
        bool TryGetDateAndTime(out HeaderFooter value);

        /// <summary>
        /// DateAndTime (readonly)
        /// Type: ICachedHeaderFooter
        /// </summary>
        ICachedHeaderFooter DateAndTime { get; }

        /// <summary>
        /// Checks if SlideNumber is not None.
        /// </summary>
        bool TryGetSlideNumber(out HeaderFooter value);

        /// <summary>
        /// SlideNumber (readonly)
        /// Type: ICachedHeaderFooter
        /// </summary>
        ICachedHeaderFooter SlideNumber { get; }
    }
}
#pragma warning restore CS1591

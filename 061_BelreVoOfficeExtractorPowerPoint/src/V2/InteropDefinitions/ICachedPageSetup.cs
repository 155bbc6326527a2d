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
    /// ICachedPageSetup interface.
    /// </summary>
    public interface ICachedPageSetup
    {
        /// <summary>
        /// Element (readonly)
        /// Type: PageSetup (PowerPoint)
        /// </summary>
        PageSetup Element { get; }

        /// <summary>
        /// Checks if FirstSlideNumber is not None.
        /// </summary>
        bool TryGetFirstSlideNumber(out Nullable<int> value);

        /// <summary>
        /// FirstSlideNumber (read-write)
        /// Type: Int32
        /// </summary>
        Nullable<int> FirstSlideNumber { get; }

        /// <summary>
        /// Checks if SlideWidth is not None.
        /// </summary>
        bool TryGetSlideWidth(out Nullable<float> value);

        /// <summary>
        /// SlideWidth (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> SlideWidth { get; }

        /// <summary>
        /// Checks if SlideHeight is not None.
        /// </summary>
        bool TryGetSlideHeight(out Nullable<float> value);

        /// <summary>
        /// SlideHeight (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> SlideHeight { get; }

        /// <summary>
        /// Checks if SlideSize is not None.
        /// </summary>
        bool TryGetSlideSize(out Nullable<SlideSizeType> value);

        /// <summary>
        /// SlideSize (read-write)
        /// Type: SlideSizeType
        /// </summary>
        Nullable<SlideSizeType> SlideSize { get; }

        /// <summary>
        /// Checks if SlideOrientation is not None.
        /// </summary>
        bool TryGetSlideOrientation(out Nullable<Orientation> value);

        /// <summary>
        /// SlideOrientation (read-write)
        /// Type: Orientation
        /// </summary>
        Nullable<Orientation> SlideOrientation { get; }

        /// <summary>
        /// Checks if NotesOrientation is not None.
        /// </summary>
        bool TryGetNotesOrientation(out Nullable<Orientation> value);

        /// <summary>
        /// NotesOrientation (read-write)
        /// Type: Orientation
        /// </summary>
        Nullable<Orientation> NotesOrientation { get; }
    }
}
#pragma warning restore CS1591

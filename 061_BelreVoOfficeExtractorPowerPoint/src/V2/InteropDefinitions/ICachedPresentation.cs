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
    /// ICachedPresentation interface.
    /// </summary>
    public interface ICachedPresentation
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Presentation (PowerPoint)
        /// </summary>
        Presentation Element { get; }

        /// <summary>
        /// Checks if Source is not None.
        /// </summary>
        bool TryGetSource(out Presentation value);

        /// <summary>
        /// Source (readonly)
        /// Type: ICachedPresentationSource
        /// </summary>
        ICachedPresentationSource Source { get; }

        /// <summary>
        /// Checks if Runtime is not None.
        /// </summary>
        bool TryGetRuntime(out Presentation value);

        /// <summary>
        /// Runtime (readonly)
        /// Type: ICachedPresentationRuntime
        /// </summary>
        ICachedPresentationRuntime Runtime { get; }

        /// <summary>
        /// Checks if NotesMaster is not None.
        /// </summary>
        bool TryGetNotesMaster(out Master value);

        /// <summary>
        /// NotesMaster (readonly)
        /// Type: ICachedMaster
        /// </summary>
        ICachedMaster NotesMaster { get; }

        /// <summary>
        /// Checks if PageSetup is not None.
        /// </summary>
        bool TryGetPageSetup(out PageSetup value);

        /// <summary>
        /// PageSetup (readonly)
        /// Type: ICachedPageSetup
        /// </summary>
        ICachedPageSetup PageSetup { get; }

        /// <summary>
        /// Checks if SlideShowSettings is not None.
        /// </summary>
        bool TryGetSlideShowSettings(out SlideShowSettings value);

        /// <summary>
        /// SlideShowSettings (readonly)
        /// Type: ICachedSlideShowSettings
        /// </summary>
        ICachedSlideShowSettings SlideShowSettings { get; }

        /// <summary>
        /// Tags (readonly)
        /// Type: List of ICachedTag
        /// </summary>
        IReadOnlyList<ICachedTag> Tags { get; }

        /// <summary>
        /// ExtraColors (read-write)
        /// Type: List of ICachedExtraColor
        /// </summary>
        IReadOnlyList<ICachedExtraColor> ExtraColors { get; }

        /// <summary>
        /// Slides (readonly)
        /// Type: List of ICachedSlide
        /// </summary>
        IReadOnlyList<ICachedSlide> Slides { get; }

        /// <summary>
        /// Designs (readonly)
        /// Type: List of ICachedDesign
        /// </summary>
        IReadOnlyList<ICachedDesign> Designs { get; }

        /// <summary>
        /// Sections (readonly)
        /// Type: List of ICachedSection
        /// </summary>
        IReadOnlyList<ICachedSection> Sections { get; }

        /// <summary>
        /// BuiltInDocumentProperties (readonly)
        /// Type: List of ICachedDocumentProperty
        /// </summary>
        IReadOnlyList<ICachedDocumentProperty> BuiltInDocumentProperties { get; }

        /// <summary>
        /// Fonts (readonly)
        /// Type: List of ICachedPresentationFont
        /// </summary>
        IReadOnlyList<ICachedPresentationFont> Fonts { get; }

        /// <summary>
        /// CustomDocumentProperties (readonly)
        /// Type: List of ICachedDocumentProperty
        /// </summary>
        IReadOnlyList<ICachedDocumentProperty> CustomDocumentProperties { get; }
    }
}
#pragma warning restore CS1591

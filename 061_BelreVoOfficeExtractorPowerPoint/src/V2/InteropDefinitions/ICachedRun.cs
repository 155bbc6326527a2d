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
    /// ICachedRun interface.
    /// </summary>
    public interface ICachedRun
    {
        /// <summary>
        /// Checks if Text is not None.
        /// </summary>
        bool TryGetText(out string value);

        /// <summary>
        /// Text (read-write)
        /// Type: String
        /// </summary>
        string Text { get; }

        /// <summary>
        /// Checks if Start is not None.
        /// </summary>
        bool TryGetStart(out Nullable<int> value);

        /// <summary>
        /// Start (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> Start { get; }

        /// <summary>
        /// Checks if Length is not None.
        /// </summary>
        bool TryGetLength(out Nullable<int> value);

        /// <summary>
        /// Length (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> Length { get; }

        /// <summary>
        /// Checks if BoundLeft is not None.
        /// </summary>
        bool TryGetBoundLeft(out Nullable<float> value);

        /// <summary>
        /// BoundLeft (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> BoundLeft { get; }

        /// <summary>
        /// Checks if BoundTop is not None.
        /// </summary>
        bool TryGetBoundTop(out Nullable<float> value);

        /// <summary>
        /// BoundTop (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> BoundTop { get; }

        /// <summary>
        /// Checks if BoundHeight is not None.
        /// </summary>
        bool TryGetBoundHeight(out Nullable<float> value);

        /// <summary>
        /// BoundHeight (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> BoundHeight { get; }

        /// <summary>
        /// Checks if BoundWidth is not None.
        /// </summary>
        bool TryGetBoundWidth(out Nullable<float> value);

        /// <summary>
        /// BoundWidth (readonly)
        /// Type: Single
        /// </summary>
        Nullable<float> BoundWidth { get; }

        /// <summary>
        /// RunFormat (readonly)
        /// Type: ICachedRunFormat
        /// </summary>
        ICachedRunFormat RunFormat { get; }

        /// <summary>
        /// ParentParagraph (readonly)
        /// Type: ICachedParagraph
        /// </summary>
        ICachedParagraph ParentParagraph { get; }

        /// <summary>
        /// ParentTextFrame (readonly)
        /// Type: ICachedTextFrame
        /// </summary>
        ICachedTextFrame ParentTextFrame { get; }

        /// <summary>
        /// Index (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> Index { get; }
    }
}
#pragma warning restore CS1591

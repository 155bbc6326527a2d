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
    /// ICachedHeaderFooter interface.
    /// </summary>
    public interface ICachedHeaderFooter
    {
        /// <summary>
        /// Element (readonly)
        /// Type: HeaderFooter (PowerPoint)
        /// </summary>
        HeaderFooter Element { get; }

        /// <summary>
        /// Checks if Text is not None.
        /// </summary>
        bool TryGetText(out string value);

        /// <summary>
        /// Text (readonly)
        /// Type: String
        /// </summary>
        string Text { get; }

        /// <summary>
        /// Checks if Visible is not None.
        /// </summary>
        bool TryGetVisible(out Nullable<bool> value);

        /// <summary>
        /// Visible (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Visible { get; }

        /// <summary>
        /// Checks if UseFormat is not None.
        /// </summary>
        bool TryGetUseFormat(out Nullable<bool> value);

        /// <summary>
        /// UseFormat (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> UseFormat { get; }

        /// <summary>
        /// Checks if Format is not None.
        /// </summary>
        bool TryGetFormat(out Nullable<DateTimeFormat> value);

        /// <summary>
        /// Format (readonly)
        /// Type: DateTimeFormat
        /// </summary>
        Nullable<DateTimeFormat> Format { get; }
    }
}
#pragma warning restore CS1591

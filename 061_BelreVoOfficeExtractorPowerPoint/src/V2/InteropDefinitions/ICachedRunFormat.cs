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
    /// ICachedRunFormat interface.
    /// </summary>
    public interface ICachedRunFormat
    {
        /// <summary>
        /// Checks if LanguageID is not None.
        /// </summary>
        bool TryGetLanguageID(out string value);

        /// <summary>
        /// LanguageID (read-write)
        /// Type: String
        /// </summary>
        string LanguageID { get; }

        /// <summary>
        /// Font (readonly)
        /// Type: ICachedFont
        /// </summary>
        ICachedFont Font { get; }
    }
}
#pragma warning restore CS1591

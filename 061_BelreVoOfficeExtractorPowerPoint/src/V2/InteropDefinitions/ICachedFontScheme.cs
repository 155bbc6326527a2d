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
    /// ICachedFontScheme interface.
    /// </summary>
    public interface ICachedFontScheme
    {
        /// <summary>
        /// Element (readonly)
        /// Type: ThemeFontScheme (Microsoft.Office.Core)
        /// </summary>
        ThemeFontScheme Element { get; }

        /// <summary>
        /// Checks if LatinMajorFont is not None.
        /// </summary>
        bool TryGetLatinMajorFont(out string value);

        /// <summary>
        /// LatinMajorFont (read-write)
        /// Type: String
        /// </summary>
        string LatinMajorFont { get; }

        /// <summary>
        /// Checks if LatinMinorFont is not None.
        /// </summary>
        bool TryGetLatinMinorFont(out string value);

        /// <summary>
        /// LatinMinorFont (read-write)
        /// Type: String
        /// </summary>
        string LatinMinorFont { get; }

        /// <summary>
        /// Checks if EastAsianMajorFont is not None.
        /// </summary>
        bool TryGetEastAsianMajorFont(out string value);

        /// <summary>
        /// EastAsianMajorFont (read-write)
        /// Type: String
        /// </summary>
        string EastAsianMajorFont { get; }

        /// <summary>
        /// Checks if EastAsianMinorFont is not None.
        /// </summary>
        bool TryGetEastAsianMinorFont(out string value);

        /// <summary>
        /// EastAsianMinorFont (read-write)
        /// Type: String
        /// </summary>
        string EastAsianMinorFont { get; }

        /// <summary>
        /// Checks if ComplexScriptMajorFont is not None.
        /// </summary>
        bool TryGetComplexScriptMajorFont(out string value);

        /// <summary>
        /// ComplexScriptMajorFont (read-write)
        /// Type: String
        /// </summary>
        string ComplexScriptMajorFont { get; }

        /// <summary>
        /// Checks if ComplexScriptMinorFont is not None.
        /// </summary>
        bool TryGetComplexScriptMinorFont(out string value);

        /// <summary>
        /// ComplexScriptMinorFont (read-write)
        /// Type: String
        /// </summary>
        string ComplexScriptMinorFont { get; }
    }
}
#pragma warning restore CS1591

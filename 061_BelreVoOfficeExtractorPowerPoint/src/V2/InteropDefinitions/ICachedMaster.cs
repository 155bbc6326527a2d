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
    /// ICachedMaster interface.
    /// </summary>
    public interface ICachedMaster
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Master (PowerPoint)
        /// </summary>
        Master Element { get; }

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
        /// Checks if TextStyles is not None.
        /// </summary>
        bool TryGetTextStyles(out TextStyles value);

        /// <summary>
        /// TextStyles (readonly)
        /// Type: ICachedTextStyles
        /// </summary>
        ICachedTextStyles TextStyles { get; }

        /// <summary>
        /// Checks if FontScheme is not None.
        /// </summary>
        bool TryGetFontScheme(out ThemeFontScheme value);

        /// <summary>
        /// FontScheme (readonly)
        /// Type: ICachedFontScheme
        /// </summary>
        ICachedFontScheme FontScheme { get; }

        /// <summary>
        /// Checks if ColorScheme is not None.
        /// </summary>
        bool TryGetColorScheme(out ThemeColorScheme value);

        /// <summary>
        /// ColorScheme (readonly)
        /// Type: ICachedColorScheme
        /// </summary>
        ICachedColorScheme ColorScheme { get; }

        /// <summary>
        /// Shapes (read-write)
        /// Type: List of ICachedShape
        /// </summary>
        IReadOnlyList<ICachedShape> Shapes { get; }

        /// <summary>
        /// CustomLayouts (readonly)
        /// Type: List of ICachedCustomLayout
        /// </summary>
        IReadOnlyList<ICachedCustomLayout> CustomLayouts { get; }
    }
}
#pragma warning restore CS1591

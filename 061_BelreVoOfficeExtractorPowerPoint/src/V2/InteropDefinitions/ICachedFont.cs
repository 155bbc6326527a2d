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
    /// ICachedFont interface.
    /// </summary>
    public interface ICachedFont
    {
        /// <summary>
        /// Checks if Name is not None.
        /// </summary>
        bool TryGetName(out string value);

        /// <summary>
        /// Name (read-write)
        /// Type: String
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Checks if NameFarEast is not None.
        /// </summary>
        bool TryGetNameFarEast(out string value);

        /// <summary>
        /// NameFarEast (read-write)
        /// Type: String
        /// </summary>
        string NameFarEast { get; }

        /// <summary>
        /// Checks if NameComplexScript is not None.
        /// </summary>
        bool TryGetNameComplexScript(out string value);

        /// <summary>
        /// NameComplexScript (read-write)
        /// Type: String
        /// </summary>
        string NameComplexScript { get; }

        /// <summary>
        /// Checks if Size is not None.
        /// </summary>
        bool TryGetSize(out Nullable<float> value);

        /// <summary>
        /// Size (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Size { get; }

        /// <summary>
        /// Checks if Bold is not None.
        /// </summary>
        bool TryGetBold(out Nullable<bool> value);

        /// <summary>
        /// Bold (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Bold { get; }

        /// <summary>
        /// Checks if Italic is not None.
        /// </summary>
        bool TryGetItalic(out Nullable<bool> value);

        /// <summary>
        /// Italic (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Italic { get; }

        /// <summary>
        /// Checks if Underline is not None.
        /// </summary>
        bool TryGetUnderline(out Nullable<bool> value);

        /// <summary>
        /// Underline (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Underline { get; }

        /// <summary>
        /// Checks if UnderlineStyle is not None.
        /// </summary>
        bool TryGetUnderlineStyle(out Nullable<UnderlineStyle> value);

        /// <summary>
        /// UnderlineStyle (read-write)
        /// Type: UnderlineStyle
        /// </summary>
        Nullable<UnderlineStyle> UnderlineStyle { get; }

        /// <summary>
        /// Checks if Superscript is not None.
        /// </summary>
        bool TryGetSuperscript(out Nullable<bool> value);

        /// <summary>
        /// Superscript (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Superscript { get; }

        /// <summary>
        /// Checks if Subscript is not None.
        /// </summary>
        bool TryGetSubscript(out Nullable<bool> value);

        /// <summary>
        /// Subscript (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Subscript { get; }

        /// <summary>
        /// Checks if StrikeThrough is not None.
        /// </summary>
        bool TryGetStrikeThrough(out Nullable<bool> value);

        /// <summary>
        /// StrikeThrough (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> StrikeThrough { get; }

        /// <summary>
        /// Checks if DoubleStrikeThrough is not None.
        /// </summary>
        bool TryGetDoubleStrikeThrough(out Nullable<bool> value);

        /// <summary>
        /// DoubleStrikeThrough (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> DoubleStrikeThrough { get; }

        /// <summary>
        /// Checks if SmallCaps is not None.
        /// </summary>
        bool TryGetSmallCaps(out Nullable<bool> value);

        /// <summary>
        /// SmallCaps (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> SmallCaps { get; }

        /// <summary>
        /// Checks if AllCaps is not None.
        /// </summary>
        bool TryGetAllCaps(out Nullable<bool> value);

        /// <summary>
        /// AllCaps (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> AllCaps { get; }

        /// <summary>
        /// Fill (read-write)
        /// Type: ICachedFillFormat
        /// </summary>
        ICachedFillFormat Fill { get; }

        /// <summary>
        /// Glow (read-write)
        /// Type: ICachedGlowFormat
        /// </summary>
        ICachedGlowFormat Glow { get; }

        /// <summary>
        /// Shadow (read-write)
        /// Type: ICachedShadowFormat
        /// </summary>
        ICachedShadowFormat Shadow { get; }

        /// <summary>
        /// UnderlineColor (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat UnderlineColor { get; }

        /// <summary>
        /// Highlight (read-write)
        /// Type: ICachedColorFormat
        /// </summary>
        ICachedColorFormat Highlight { get; }
    }
}
#pragma warning restore CS1591

/*
 * Reads font properties from either an Office Font2 or a PowerPoint Font, with a pair of static
 * overloads per property so the same member name works on both object kinds. Tri-state flags
 * become bools, and the underline style goes through TextEnumConverter. Where the PowerPoint Font
 * overload reads nothing, it returns null. The fill, glow, shadow and colour members return
 * sub-objects rather than values, and their attributes tie each one to the definition class that
 * reads it further.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using AliasO  = Microsoft.Office.Core;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Font), typeof(FontQuery))]
    public static class FontDefinition
    {
        public static string   Name(AliasO.Font2 f)            => f.Name;
        public static string   Name(AliasPP.Font f)            => f.Name;

        public static string   NameFarEast(AliasO.Font2 f)     => f.NameFarEast;
        public static string   NameFarEast(AliasPP.Font f)     => f.NameFarEast;

        public static string   NameComplexScript(AliasO.Font2 f)      => f.NameComplexScript;
        /// <summary>
        /// The PowerPoint overload reads nothing from its argument, so the complex-script name
        /// comes back as null rather than an empty string.
        /// </summary>
        public static string   NameComplexScript(AliasPP.Font a)      => null;

        public static float?   Size(AliasO.Font2 f)            => f.Size;
        public static float?   Size(AliasPP.Font f)            => f.Size;

        /// <summary>
        /// Only msoTrue maps to true; msoFalse and any other tri-state, such as a value mixed
        /// across a range, give false. These flag overloads therefore return true or false but
        /// never null, despite the nullable type.
        /// </summary>
        public static bool?    Bold(AliasO.Font2 f)            => f.Bold == AliasO.MsoTriState.msoTrue;
        public static bool?    Bold(AliasPP.Font f)            => f.Bold == AliasO.MsoTriState.msoTrue;

        public static bool?    Italic(AliasO.Font2 f)          => f.Italic == AliasO.MsoTriState.msoTrue;
        public static bool?    Italic(AliasPP.Font f)          => f.Italic == AliasO.MsoTriState.msoTrue;

        /// <summary>
        /// The Font2 overload derives underline from the style enum, so any style other than
        /// msoNoUnderline counts as underlined; a double underline, for example, gives true. The
        /// PowerPoint overload reads the tri-state Underline flag instead.
        /// </summary>
        public static bool?    Underline(AliasO.Font2 f)       => f.UnderlineStyle != AliasO.MsoTextUnderlineType.msoNoUnderline;
        public static bool?    Underline(AliasPP.Font f)       => f.Underline == AliasO.MsoTriState.msoTrue;

        /// <summary>
        /// Converts the Office underline enum to the schema's UnderlineStyle, while the PowerPoint
        /// overload reads nothing and gives null.
        /// </summary>
        public static UnderlineStyle? UnderlineStyle(AliasO.Font2 f) => TextEnumConverter.ConvertUnderlineStyle(f.UnderlineStyle);
        public static UnderlineStyle? UnderlineStyle(AliasPP.Font a) => null;

        public static bool?    Superscript(AliasO.Font2 f)     => f.Superscript == AliasO.MsoTriState.msoTrue;
        public static bool?    Superscript(AliasPP.Font f)     => f.Superscript == AliasO.MsoTriState.msoTrue;

        public static bool?    Subscript(AliasO.Font2 f)       => f.Subscript == AliasO.MsoTriState.msoTrue;
        public static bool?    Subscript(AliasPP.Font f)       => f.Subscript == AliasO.MsoTriState.msoTrue;


        // not supported by powerpoint
        public static bool?    StrikeThrough(AliasO.Font2 f)          => f.StrikeThrough == AliasO.MsoTriState.msoTrue;
        public static bool?    StrikeThrough(AliasPP.Font a)          => null;

        public static bool?    DoubleStrikeThrough(AliasO.Font2 f)    => f.DoubleStrikeThrough == AliasO.MsoTriState.msoTrue;
        public static bool?    DoubleStrikeThrough(AliasPP.Font a)    => null;

        public static bool?    SmallCaps(AliasO.Font2 f)              => f.Smallcaps == AliasO.MsoTriState.msoTrue;
        public static bool?    SmallCaps(AliasPP.Font a)              => null;

        public static bool?    AllCaps(AliasO.Font2 f)                => f.Allcaps == AliasO.MsoTriState.msoTrue;
        public static bool?    AllCaps(AliasPP.Font a)                => null;

        /// <summary>
        /// Returns the Font2 fill object itself, and the attribute points the navigation at
        /// FillFormatDefinition. The PowerPoint overload returns null, so there is no object to
        /// navigate into from that side.
        /// </summary>
        [InteropNavigation(typeof(FillFormatDefinition))]
        public static AliasO.FillFormat      Fill(AliasO.Font2 f)       => f.Fill;
        public static AliasO.FillFormat Fill(AliasPP.Font a)            => null;

        [InteropNavigation(typeof(GlowFormatDefinition))]
        public static AliasO.GlowFormat      Glow(AliasO.Font2 f)       => f.Glow;
        public static AliasO.GlowFormat Glow(AliasPP.Font a)            => null;

        [InteropNavigation(typeof(ShadowFormatDefinition))]
        public static AliasO.ShadowFormat    Shadow(AliasO.Font2 f)     => f.Shadow;
        public static AliasO.ShadowFormat Shadow(AliasPP.Font a)        => null;

        /// <summary>
        /// UnderlineColor and Highlight both lead to ColorFormatDefinition, so the same definition
        /// reads both colours.
        /// </summary>
        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static AliasO.ColorFormat     UnderlineColor(AliasO.Font2 f)  => f.UnderlineColor;
        public static AliasO.ColorFormat UnderlineColor(AliasPP.Font a)     => null;

        [InteropNavigation(typeof(ColorFormatDefinition))]
        public static AliasO.ColorFormat     Highlight(AliasO.Font2 f)       => f.Highlight;
        public static AliasO.ColorFormat Highlight(AliasPP.Font a)           => null;
    }
}

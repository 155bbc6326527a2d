/*
 * Maps a paragraph's formatting into Schema.ParagraphFormat values, with one reader for the Office
 * Core ParagraphFormat2 and a twin for the PowerPoint Interop ParagraphFormat. Numbers are copied
 * as they are, enumerations go through TextEnumConverter, and tri-state flags collapse to true or
 * false. Four indent readers have data only on the Core side. The Bullet member leads on to
 * BulletFormatDefinition, where bullet settings are read.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using Core = Microsoft.Office.Core;
    using Interop = Microsoft.Office.Interop.PowerPoint;
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
    using Enums = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Schema.ParagraphFormat), typeof(ParagraphFormatQuery))]
    public static class ParagraphFormatDefinition
    {
        /// <summary>
        /// Alignment, TextDirection and BaseLineAlignment pass the Office value to
        /// TextEnumConverter, so the schema holds the project's own enums rather than Office enum
        /// types.
        /// </summary>
        public static Enums.ParagraphAlignment? Alignment(Core.ParagraphFormat2 p) => TextEnumConverter.ConvertParagraphAlignment(p.Alignment);
        public static Enums.ParagraphAlignment? Alignment(Interop.ParagraphFormat p) => TextEnumConverter.ConvertParagraphAlignment(p.Alignment);
        /// <summary>
        /// Spacing values are copied unconverted; the nullable types only widen them, so these
        /// readers never produce null themselves.
        /// </summary>
        public static float? SpaceBefore(Core.ParagraphFormat2 p) => p.SpaceBefore;
        public static float? SpaceBefore(Interop.ParagraphFormat p) => p.SpaceBefore;
        public static float? SpaceAfter(Core.ParagraphFormat2 p) => p.SpaceAfter;
        public static float? SpaceAfter(Interop.ParagraphFormat p) => p.SpaceAfter;
        public static float? SpaceWithin(Core.ParagraphFormat2 p) => p.SpaceWithin;
        public static float? SpaceWithin(Interop.ParagraphFormat p) => p.SpaceWithin;
        /// <summary>
        /// IndentLevel and the three indent readers after it get values only from ParagraphFormat2.
        /// The Interop overloads ignore their argument and return null, so a paragraph read through
        /// Interop carries no indent data.
        /// </summary>
        public static int? IndentLevel(Core.ParagraphFormat2 p) => p.IndentLevel;
        public static int? IndentLevel(Interop.ParagraphFormat a) => null;
        public static float? FirstLineIndent(Core.ParagraphFormat2 p) => p.FirstLineIndent;
        public static float? FirstLineIndent(Interop.ParagraphFormat a) => null;
        public static float? LeftIndent(Core.ParagraphFormat2 p) => p.LeftIndent;
        public static float? LeftIndent(Interop.ParagraphFormat a) => null;
        public static float? RightIndent(Core.ParagraphFormat2 p) => p.RightIndent;
        public static float? RightIndent(Interop.ParagraphFormat a) => null;
        /// <summary>
        /// Each flag is true only for msoTrue; any other state, including mixed, gives false. These
        /// bool? readers therefore never return null.
        /// </summary>
        public static bool? WordWrap(Core.ParagraphFormat2 p) => p.WordWrap == Core.MsoTriState.msoTrue;
        public static bool? WordWrap(Interop.ParagraphFormat p) => p.WordWrap == Core.MsoTriState.msoTrue;
        public static bool? HangingPunctuation(Core.ParagraphFormat2 p) => p.HangingPunctuation == Core.MsoTriState.msoTrue;
        public static bool? HangingPunctuation(Interop.ParagraphFormat p) => p.HangingPunctuation == Core.MsoTriState.msoTrue;
        /// <summary>
        /// The Core reader takes its value from FarEastLineBreakLevel and the Interop one from
        /// FarEastLineBreakControl; both feed the same schema field.
        /// </summary>
        public static bool? FarEastLineBreakControl(Core.ParagraphFormat2 p) => p.FarEastLineBreakLevel == Core.MsoTriState.msoTrue;
        public static bool? FarEastLineBreakControl(Interop.ParagraphFormat p) => p.FarEastLineBreakControl == Core.MsoTriState.msoTrue;
        public static bool? LineRuleBefore(Core.ParagraphFormat2 p) => p.LineRuleBefore == Core.MsoTriState.msoTrue;
        public static bool? LineRuleBefore(Interop.ParagraphFormat p) => p.LineRuleBefore == Core.MsoTriState.msoTrue;
        public static bool? LineRuleAfter(Core.ParagraphFormat2 p) => p.LineRuleAfter == Core.MsoTriState.msoTrue;
        public static bool? LineRuleAfter(Interop.ParagraphFormat p) => p.LineRuleAfter == Core.MsoTriState.msoTrue;
        public static bool? LineRuleWithin(Core.ParagraphFormat2 p) => p.LineRuleWithin == Core.MsoTriState.msoTrue;
        public static bool? LineRuleWithin(Interop.ParagraphFormat p) => p.LineRuleWithin == Core.MsoTriState.msoTrue;
        public static Enums.TextDirection? TextDirection(Core.ParagraphFormat2 p) => TextEnumConverter.ConvertTextDirection(p.TextDirection);
        public static Enums.TextDirection? TextDirection(Interop.ParagraphFormat p) => TextEnumConverter.ConvertTextDirection(p.TextDirection);
        /// <summary>
        /// The two Office types spell the property differently: BaselineAlignment on
        /// ParagraphFormat2, BaseLineAlignment on the Interop ParagraphFormat.
        /// </summary>
        public static Enums.BaselineAlignment? BaseLineAlignment(Core.ParagraphFormat2 p) => TextEnumConverter.ConvertBaseLineAlignment(p.BaselineAlignment);
        public static Enums.BaselineAlignment? BaseLineAlignment(Interop.ParagraphFormat p) => TextEnumConverter.ConvertBaseLineAlignment(p.BaseLineAlignment);

        /// <summary>
        /// Returns the format's Bullet object unchanged; BulletFormatDefinition reads the bullet
        /// settings from it.
        /// </summary>
        [InteropNavigation(typeof(BulletFormatDefinition))]
        public static Core.BulletFormat2 BulletFormat(Core.ParagraphFormat2 p) => p.Bullet;

        [InteropNavigation(typeof(BulletFormatDefinition))]
        public static Interop.BulletFormat BulletFormat(Interop.ParagraphFormat p) => p.Bullet;
    }
}

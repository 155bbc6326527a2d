/*
 * Describes a text run, reading its text, character start, length and bounding box from either an
 * Office TextRange2 or a PowerPoint TextRange through paired overloads. Context members name the
 * paragraph and text frame the run belongs to, together with its index. RunFormat passes the same
 * range on to RunFormatDefinition, which reads language and font.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using AliasO  = Microsoft.Office.Core;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Run), typeof(RunsQuery))]
    public static class RunDefinition
    {
        /// <summary>
        /// These context members are declared only to carry their attributes, and nothing in this
        /// class assigns them. Each ReferenceType names the definition its parent belongs to.
        /// </summary>
        [InteropContext(ReferenceType = typeof(ParagraphDefinition))]
        public static dynamic ParentParagraph            { get; }
        [InteropContext(ReferenceType = typeof(TextFrameDefinition))]
        public static dynamic ParentTextFrame            { get; }
        [InteropContext]
        public static int?    Index                      { get; }

        public static string Text(AliasO.TextRange2 r)   => r.Text;
        public static string Text(AliasPP.TextRange r)   => r.Text;

        /// <summary>
        /// Start and Length come straight from the range, so a run with Start 5 and Length 3 covers
        /// characters 5 to 7 of the parent text.
        /// </summary>
        public static int? Start(AliasO.TextRange2 r)    => r.Start;
        public static int? Start(AliasPP.TextRange r)    => r.Start;

        public static int? Length(AliasO.TextRange2 r)   => r.Length;
        public static int? Length(AliasPP.TextRange r)   => r.Length;

        public static float? BoundLeft(AliasO.TextRange2 r)    => r.BoundLeft;
        public static float? BoundLeft(AliasPP.TextRange r)    => r.BoundLeft;

        public static float? BoundTop(AliasO.TextRange2 r)     => r.BoundTop;
        public static float? BoundTop(AliasPP.TextRange r)     => r.BoundTop;

        public static float? BoundHeight(AliasO.TextRange2 r)  => r.BoundHeight;
        public static float? BoundHeight(AliasPP.TextRange r)  => r.BoundHeight;

        public static float? BoundWidth(AliasO.TextRange2 r)   => r.BoundWidth;
        public static float? BoundWidth(AliasPP.TextRange r)   => r.BoundWidth;

        /// <summary>
        /// Returns the range unchanged, because the run and its format are the same COM object.
        /// Formatting is then read from it under RunFormatDefinition instead of here.
        /// </summary>
        [InteropNavigation(typeof(RunFormatDefinition))]
        public static AliasO.TextRange2 RunFormat(AliasO.TextRange2 r)   => r;

        [InteropNavigation(typeof(RunFormatDefinition))]
        public static AliasPP.TextRange RunFormat(AliasPP.TextRange r)   => r;
    }
}

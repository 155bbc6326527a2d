/*
 * Describes how a paragraph is read from PowerPoint text. Each reader is written twice: once for
 * the Office Core TextRange2 and once for the PowerPoint Interop TextRange, so either text model
 * can fill the same paragraph schema. Plain values are read straight from the range. The format
 * members return an object that ParagraphFormatDefinition or RunFormatDefinition reads further,
 * and Runs lists child ranges for RunDefinition.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using Core = Microsoft.Office.Core;
    using Interop = Microsoft.Office.Interop.PowerPoint;
    using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

    /// <summary>
    /// The class is static and keeps no state: every member reads one property of the range it is
    /// given, or hands that range or a part of it onward.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(Schema.Paragraph), typeof(ParagraphsQuery))]
    public static class ParagraphDefinition
    {
        /// <summary>
        /// This is a context value, not something read from the range; both Runs overloads name it
        /// in PassContext so each run receives its paragraph's text frame.
        /// </summary>
        [InteropContext(ReferenceType = typeof(TextFrameDefinition))]
        public static object ParentTextFrame { get; }

        [InteropContext]
        public static int? Index { get; }

        /// <summary>
        /// Text, Start, Length and the Bound members read the range directly; the nullable types
        /// only widen plain values, so these readers never return null themselves.
        /// </summary>
        public static string Text(Core.TextRange2 p) => p.Text;
        public static string Text(Interop.TextRange p) => p.Text;
        public static int? Start(Core.TextRange2 p) => p.Start;
        public static int? Start(Interop.TextRange p) => p.Start;
        public static int? Length(Core.TextRange2 p) => p.Length;
        public static int? Length(Interop.TextRange p) => p.Length;
        public static float? BoundLeft(Core.TextRange2 p) => p.BoundLeft;
        public static float? BoundLeft(Interop.TextRange p) => p.BoundLeft;
        public static float? BoundTop(Core.TextRange2 p) => p.BoundTop;
        public static float? BoundTop(Interop.TextRange p) => p.BoundTop;
        public static float? BoundHeight(Core.TextRange2 p) => p.BoundHeight;
        public static float? BoundHeight(Interop.TextRange p) => p.BoundHeight;
        public static float? BoundWidth(Core.TextRange2 p) => p.BoundWidth;
        public static float? BoundWidth(Interop.TextRange p) => p.BoundWidth;

        [InteropNavigation(typeof(ParagraphFormatDefinition))]
        public static Core.ParagraphFormat2 ParagraphFormat(Core.TextRange2 p) => p.ParagraphFormat;

        [InteropNavigation(typeof(ParagraphFormatDefinition))]
        public static Interop.ParagraphFormat ParagraphFormat(Interop.TextRange p) => p.ParagraphFormat;

        /// <summary>
        /// Returns the paragraph range unchanged, so RunFormatDefinition reads character formatting
        /// across the whole paragraph rather than a single run.
        /// </summary>
        [InteropNavigation(typeof(RunFormatDefinition))]
        public static Core.TextRange2 DefaultRunFormat(Core.TextRange2 p) => p;

        [InteropNavigation(typeof(RunFormatDefinition))]
        public static Interop.TextRange DefaultRunFormat(Interop.TextRange p) => p;

        /// <summary>
        /// This is a lazy iterator, so nothing is fetched from Office until the caller enumerates.
        /// Passing -1 for both start and length requests every run. If SafeAccessor reports
        /// failure, the sequence is empty, and null entries are skipped so consumers never receive
        /// them.
        /// </summary>
        [InteropCollection(typeof(RunDefinition), PassSelf = "parentParagraph", PassContext = new[] { "ParentTextFrame" }, PassIndex = "index")]
        public static IEnumerable<Core.TextRange2> Runs(Core.TextRange2 p)
        {
            if (!OfficeInterop.Helpers.SafeAccessor.TryGet<Core.TextRange2>(() => p.get_Runs(-1, -1), out var collection))
            {
                yield break;
            }

            foreach (Core.TextRange2 item in collection)
            {
                if (item is null)
                {
                    continue;
                }

                yield return item;
            }
        }

        /// <summary>
        /// Same flow as the TextRange2 overload, but through the Interop TextRange.Runs method.
        /// </summary>
        [InteropCollection(typeof(RunDefinition), PassSelf = "parentParagraph", PassContext = new[] { "ParentTextFrame" }, PassIndex = "index")]
        public static IEnumerable<Interop.TextRange> Runs(Interop.TextRange p)
        {
            if (!OfficeInterop.Helpers.SafeAccessor.TryGet<Interop.TextRange>(() => p.Runs(-1, -1), out var collection))
            {
                yield break;
            }

            foreach (Interop.TextRange item in collection)
            {
                if (item is null)
                {
                    continue;
                }

                yield return item;
            }
        }
    }
}

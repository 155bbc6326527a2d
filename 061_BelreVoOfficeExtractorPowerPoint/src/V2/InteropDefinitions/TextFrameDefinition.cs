/*
 * Describes a TextFrame2: its whole text, whether it has text, its length and its language, plus
 * navigations to frame formatting, default paragraph and run formatting, and a lazily yielded list
 * of paragraphs. Text, length, language and both defaults all come from the frame's full
 * TextRange. Paragraphs go to ParagraphDefinition, with PassSelf and PassIndex naming the parent
 * and index values passed along.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using AliasO  = Microsoft.Office.Core;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TextFrame), typeof(TextFrameQuery))]
    public static class TextFrameDefinition
    {
        [InteropContext(ReferenceType = typeof(ShapeDefinition))]
        public static dynamic ParentShape                { get; }

        public static string Text(AliasPP.TextFrame2 tf)   => tf.TextRange.Text;
        /// <summary>
        /// Only msoTrue gives true, so a false or mixed HasText reads as false.
        /// </summary>
        public static bool?  HasText(AliasPP.TextFrame2 tf)=> tf.HasText == AliasO.MsoTriState.msoTrue;
        public static int?   Length(AliasPP.TextFrame2 tf) => tf.TextRange.Length;

        public static string LanguageID(AliasPP.TextFrame2 tf ) 
        { 
            // A failed LanguageID read gives null instead of a language string; otherwise
            // TextEnumConverter converts the enum.
            if(!SafeAccessor.TryGet(() => tf.TextRange.LanguageID, out Microsoft.Office.Core.MsoLanguageID id))
                return null;
            return TextEnumConverter.ConvertLanguageID(id);
        }

        [InteropNavigation(typeof(TextFrameFormatDefinition))]
        public static AliasPP.TextFrame2 TextFrameFormat(AliasPP.TextFrame2 tf) => tf;

        [InteropNavigation(typeof(ParagraphFormatDefinition))]
        public static AliasO.ParagraphFormat2 DefaultParagraphFormat(AliasPP.TextFrame2 tf) => tf.TextRange.ParagraphFormat;

        /// <summary>
        /// Passing the full TextRange to RunFormatDefinition reads language and font for the whole
        /// frame, using the same definition that each run uses for its own range.
        /// </summary>
        [InteropNavigation(typeof(RunFormatDefinition))]
        public static AliasO.TextRange2 DefaultRunFormat(AliasPP.TextFrame2 tf) => tf.TextRange;

        [InteropCollection(typeof(ParagraphDefinition), PassSelf = "parentTextFrame", PassIndex = "index")]
        public static IEnumerable<AliasO.TextRange2> Paragraphs(AliasPP.TextFrame2 tf)
        {
            // If the range cannot be obtained, the sequence is empty, and any null element met
            // while enumerating is skipped.
            if(!SafeAccessor.TryGet(() =>  tf.TextRange[-1, -1], out AliasO.TextRange2 range))
                yield break;

            foreach(AliasO.TextRange2 para in range)
                if(para != null)
                    yield return para;
        }
    }
}

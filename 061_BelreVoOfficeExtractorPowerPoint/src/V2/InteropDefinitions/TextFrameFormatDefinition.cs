/*
 * Maps the layout properties of a PowerPoint TextFrame2 onto the schema TextFrameFormat, tied to
 * TextFrameFormatQuery by the InteropDefinition attribute. None of the readers use SafeAccessor,
 * so an exception from any property reaches the caller. Enum values are mapped through
 * TextEnumConverter.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using static BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters.TextEnumConverter;
using TextFrame2 = Microsoft.Office.Interop.PowerPoint.TextFrame2;
using TextFrameFormat = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.TextFrameFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [System.Diagnostics.CodeAnalysis.ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TextFrameFormat), typeof(TextFrameFormatQuery))]
    public static class TextFrameFormatDefinition
    {
        public static AutoSize? AutoSize(TextFrame2 tf) => ConvertAutoSize(tf.AutoSize);
        public static float? MarginBottom(TextFrame2 tf) => tf.MarginBottom;
        public static float? MarginLeft(TextFrame2 tf) => tf.MarginLeft;
        public static float? MarginRight(TextFrame2 tf) => tf.MarginRight;
        public static float? MarginTop(TextFrame2 tf) => tf.MarginTop;
        public static TextOrientation? Orientation(TextFrame2 tf) => ConvertOrientation(tf.Orientation);
        public static VerticalAnchor? VerticalAnchor(TextFrame2 tf) => ConvertVerticalAnchor(tf.VerticalAnchor);
        /// <summary>
        /// Only msoTrue yields true, and every other tri-state value yields false, so this reader
        /// never returns null.
        /// </summary>
        public static bool? WordWrap(TextFrame2 tf) => tf.WordWrap == Microsoft.Office.Core.MsoTriState.msoTrue;
        /// <summary>
        /// The four bound values are read from the text range reached through TextRange, not from
        /// the frame's margin properties above.
        /// </summary>
        public static float? BoundLeft(TextFrame2 tf) => tf.TextRange.BoundLeft;
        public static float? BoundTop(TextFrame2 tf) => tf.TextRange.BoundTop;
        public static float? BoundHeight(TextFrame2 tf) => tf.TextRange.BoundHeight;
        public static float? BoundWidth(TextFrame2 tf) => tf.TextRange.BoundWidth;
    }
}

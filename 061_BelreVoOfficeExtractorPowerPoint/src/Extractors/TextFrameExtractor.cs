using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using System.Collections.Generic;
using System.Linq;
using TextFrame = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.TextFrame;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;
using Master = Microsoft.Office.Interop.PowerPoint.Master;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Contains a collection of extraction methods for extracting <see cref="TextFrame"/> objects.
    /// </summary>
    internal static class TextFrameExtractor
    {
        /// <summary>
        /// Extracts the <see cref="TextFrame"/> schema object from the
        /// <paramref name="interopShape"/> object.
        /// </summary>
        /// <param name="interopShape">
        /// The object representing the Microsoft interop shape object to extract the data from.
        /// </param>
        /// <param name="master">
        /// The interop object representing the master slide this shape is on.
        /// </param>
        /// <param name="filter">
        /// An optional filter indicating which properties should be extracted.
        /// </param>
        /// <returns>
        /// The <see cref="TextFrame"/> schema object representation of the given <paramref name="interopShape"/>.
        /// </returns>
        public static TextFrame Extract(
            Shape interopShape,
            Master master,
            TextFrameFilterOptions filter = null)
        {
            if (interopShape == null)
            {
                return null;
            }

            // A shape without a text frame makes this access fail, so the failure is absorbed here
            // and the shape yields null instead of an empty frame.
            TextFrame2 textFrame2 = ComSafeAccessor.TryGet(() => interopShape.TextFrame2);
            if (textFrame2 != null)
            {
                return Extract(textFrame2, master, filter);
            }

            return null;
        }

        /// <summary>
        /// Extracts the <see cref="TextFrame"/> schema object from the
        /// <paramref name="textFrame2" /> object.
        /// </summary>
        /// <param name="textFrame2">
        /// The object representing the Microsoft interop shape object text frame
        /// to extract the data from.
        /// </param>
        /// <param name="master">
        /// The interop object representing the master slide this shape is on.
        /// </param>
        /// <param name="filter">
        /// An optional filter indicating which properties should be extracted.
        /// </param>
        /// <returns>
        /// The <see cref="TextFrame"/> schema object representation of the given
        /// <paramref name="textFrame2"/>.
        /// </returns>
        public static TextFrame Extract(
            TextFrame2 textFrame2,
            Master master,
            TextFrameFilterOptions filter = null)
        {
            if (textFrame2 == null)
            {
                return null;
            }

            // HasText is left null, not false, when the tri-state cannot be read; only msoTrue
            // maps to true, so msoFalse and mixed both become false.
            TextFrame v = new TextFrame
            {
                HasText = ComSafeAccessor
                    .TryGetAsNullable(() => textFrame2.HasText)?
                    .Equals(MsoTriState.msoTrue)
            };

            // With no filter every section is read; a filter can only narrow what is read, never
            // widen it.
            if (ShouldExtract(filter, TextFramePropertyFilterType.TextFrameFormat))
            {
                v.TextFrameFormat = new TextFrameFormat
                {
                    AutoSize = ComSafeAccessor
                        .TryGetAsNullable(() => textFrame2.AutoSize)
                        .ConvertIfHasValue(TextEnumConverter.ConvertAutoSize),
                    MarginTop = ComSafeAccessor.TryGetAsNullable(() => textFrame2.MarginTop),
                    MarginBottom = ComSafeAccessor.TryGetAsNullable(() => textFrame2.MarginBottom),
                    MarginLeft = ComSafeAccessor.TryGetAsNullable(() => textFrame2.MarginLeft),
                    MarginRight = ComSafeAccessor.TryGetAsNullable(() => textFrame2.MarginRight),
                    Orientation = ComSafeAccessor
                        .TryGetAsNullable(() => textFrame2.Orientation)
                        .ConvertIfHasValue(TextEnumConverter.ConvertOrientation),
                    VerticalAnchor = ComSafeAccessor
                        .TryGetAsNullable(() => textFrame2.VerticalAnchor)
                        .ConvertIfHasValue(TextEnumConverter.ConvertVerticalAnchor),
                    WordWrap = ComSafeAccessor
                        .TryGetAsNullable(() => textFrame2.WordWrap)?
                        .Equals(MsoTriState.msoTrue)
                };
            }

            // Without a text range the frame is returned with only HasText and any frame format
            // set; length, bounds, language, text and paragraphs all stay null.
            TextRange2 textRange2 = ComSafeAccessor.TryGet(() => textFrame2.TextRange);
            if (textRange2 == null)
            {
                return v;
            }

            v.Length = ComSafeAccessor.TryGetAsNullable(() => textRange2.Length);
            // Bounds are attached to the format object, so they are only filled when the format
            // section passed the filter and was created above.
            if (v.TextFrameFormat != null)
            {
                v.TextFrameFormat.BoundLeft = ComSafeAccessor.TryGetAsNullable(
                    () => textRange2.BoundLeft);
                v.TextFrameFormat.BoundTop = ComSafeAccessor.TryGetAsNullable(
                    () => textRange2.BoundTop);
                v.TextFrameFormat.BoundHeight = ComSafeAccessor.TryGetAsNullable(
                    () => textRange2.BoundHeight);
                v.TextFrameFormat.BoundWidth = ComSafeAccessor.TryGetAsNullable(
                    () => textRange2.BoundWidth);
            }

            // Language is read regardless of the filter, so it is present even when every filtered
            // section is excluded.
            MsoLanguageID? languageId = ComSafeAccessor.TryGetAsNullable(() => textRange2.LanguageID);
            v.Language = languageId.HasValue
                ? TextEnumConverter.ConvertLanguageID(languageId.Value)
                : null;

            if (ShouldExtract(filter, TextFramePropertyFilterType.Text))
            {
                v.Text = ComSafeAccessor.TryGet(() => textRange2.Text);
            }

            if (ShouldExtract(filter, TextFramePropertyFilterType.Paragraphs))
            {
                // The paragraph filter is passed down as-is; a null sub-filter makes every
                // paragraph property extractable.
                IEnumerable<Paragraph> paragraphs = TextRangeExtractor.ExtractParagraphs(
                    ComSafeAccessor.TryGet(() => textRange2),
                    filter?.Paragraphs);

                // A null result means the paragraph collection could not be read, and Paragraphs
                // then stays null rather than becoming an empty list.
                if (paragraphs != null)
                {
                    v.Paragraphs = new List<Paragraph>();

                    foreach (Paragraph paragraph in paragraphs)
                    {
                        v.Paragraphs.Add(paragraph);
                    }
                }
            }

            return v;
        }

        /// <summary>
        /// Determines whether or not the given filter indicates that the property type should
        /// be extracted.
        /// </summary>
        /// <param name="filter">
        /// The filter options to check.
        /// </param>
        /// <param name="property">
        /// The property type to check.
        /// </param>
        /// <returns>
        /// <b>true</b> if there is a filter indicating that the given property should be
        /// extracted; otherwise <b>false</b>.
        /// </returns>
        private static bool ShouldExtract(
            TextFrameFilterOptions filter,
            TextFramePropertyFilterType property)
        {
            return filter?.ShouldExtract(property) ?? true;
        }
    }
}

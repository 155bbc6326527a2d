using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using System.Collections.Generic;
using Paragraph = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Paragraph;
using Run = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Run;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    /// <summary>
    /// Contains a collection of extraction methods for extracting 
    /// <see cref="Paragraph"/>/<see cref="Run"/> objects.
    /// </summary>
    internal static class TextRangeExtractor
    {
        /// <summary>
        /// Converts the given interop <see cref="TextRange2"/> object into a collection of
        /// <see cref="Paragraph"/> schema objects.
        /// </summary>
        /// <param name="textRange">
        /// The interop object representing the text range to extract the data from.
        /// </param>
        /// <param name="filter">
        /// An optional filter indicating which properties should be extracted.
        /// </param>
        /// <returns>
        /// A collection of <see cref="Paragraph"/> schema objects corresponding to the given
        /// <paramref name="textRange"/> object.
        /// </returns>
        public static IEnumerable<Paragraph> ExtractParagraphs(
            TextRange2 textRange,
            ParagraphFilterOptions filter = null)
        {
            if (textRange == null)
            {
                return null;
            }

            List<Paragraph> paragraphs = new List<Paragraph>();
            // Passing -1 for both start and length asks for every paragraph in the range rather
            // than a slice of it.
            TextRange2 textRangeParagraphs = ComSafeAccessor.TryGet(() => textRange[-1, -1]);
            int? paragraphCount = ComSafeAccessor.TryGet(() => textRangeParagraphs?.Count);

            // An unreadable collection or count yields null, which callers treat differently from
            // an empty list.
            if (textRangeParagraphs == null || !paragraphCount.HasValue)
            {
                return null;
            }

            // A range reporting no paragraphs is still read as one paragraph covering the whole
            // range, so the result is never empty here.
            if (paragraphCount == 0)
            {
                paragraphs.Add(ExtractParagraph(textRange, filter));
                return paragraphs;
            }

            foreach (TextRange2 paragraph in textRangeParagraphs)
            {
                // Null entries are skipped, so the list can hold fewer paragraphs than the
                // reported count.
                if (paragraph != null)
                {
                    TextRange2 innerParagraph = paragraph;
                    Paragraph newItem = ExtractParagraph(innerParagraph, filter);
                    paragraphs.Add(newItem);
                }
            }

            return paragraphs;
        }

        /// <summary>
        /// Extracts the <see cref="Paragraph"/> schema object from the given
        /// <paramref name="textRange"/> object.
        /// </summary>
        /// <param name="textRange">
        /// The interop object representing the text range to extract the data from.
        /// </param>
        /// <param name="filter">
        /// An optional filter indicating which properties should be extracted.
        /// </param>
        /// <returns>
        /// The <see cref="Paragraph"/> schema object corresponding to the
        /// given <paramref name="textRange"/> object.
        /// </returns>
        private static Paragraph ExtractParagraph(
            TextRange2 textRange,
            ParagraphFilterOptions filter)
        {
            // Extract all the pieces that have defaults first because they may return null values and
            // the Extractor modules are only called if a filter is used or the filter is null.
            // Internally, all of the calls to a Filter's ShouldExtractX check for null filter
            // objects BUT not null property object. Therefore, if we call these Extractors before
            // the default items given to the constructor it could erroneously filter out the null
            // default properties and not set their values. Ideally, this would be fixed by erroring
            // on those functions if the given property is null, but it seems as though in this case
            // we don't have the exact same functionality as with a TextRange.  
            Paragraph v = new Paragraph
            {
                Length = ComSafeAccessor.TryGetAsNullable(() => textRange.Length), Start = ComSafeAccessor
                    .TryGetAsNullable(() => textRange.Start).ConvertIfHasValue(start => start - 1)
            };

            // Start and Length above are set before any filter check, so they are present whatever
            // the filter excludes.
            if (ShouldExtractParagraphProp(filter, ParagraphPropertyFilterType.Text))
            {
                v.Text = ComSafeAccessor.TryGet(() => textRange.Text);
            }

            if (ShouldExtractParagraphProp(filter, ParagraphPropertyFilterType.ParagraphFormat))
            {
                v.ParagraphFormat = ParagraphFormatExtractor.Extract(ComSafeAccessor.TryGet(() => textRange));
            }

            if (ShouldExtractParagraphProp(filter, ParagraphPropertyFilterType.Runs))
            {
                RunFilterOptions runFilter = filter?.Runs;
                // As with paragraphs, -1, -1 selects every run in the paragraph.
                TextRange2 textRangeRuns = ComSafeAccessor.TryGet(() => textRange.Runs[-1, -1]);

                if (textRangeRuns != null)
                {
                    v.Runs = new List<Run>();
                    int? runCount = ComSafeAccessor.TryGetAsNullable(() => textRangeRuns.Count);

                    // When runs cannot be counted or there are none, the whole paragraph is read
                    // as a single run; the early return is safe because nothing follows the run
                    // section.
                    if (!runCount.HasValue || runCount == 0)
                    {
                        v.Runs.Add(ExtractRun(textRange, runFilter));
                        return v;
                    }

                    // Unlike paragraphs, run entries are not null-checked before extraction.
                    foreach (TextRange2 textRangeRun in textRangeRuns)
                    {
                        v.Runs.Add(ExtractRun(textRangeRun, runFilter));
                    }
                }
            }

            return v;
        }

        /// <summary>
        /// Extracts the <see cref="Run"/> schema object from the given
        /// <paramref name="textRange"/> object.
        /// </summary>
        /// <param name="textRange">
        /// The interop object representing the text range to extract the data from.
        /// </param>
        /// <param name="filter">
        /// An optional filter indicating which properties should be extracted.
        /// </param>
        /// <returns>
        /// The <see cref="Run"/> schema object corresponding to the
        /// given <paramref name="textRange"/> object.
        /// </returns>
        private static Run ExtractRun(TextRange2 textRange, RunFilterOptions filter)
        {
            // The interop Start is 1-based and is shifted to 0-based here, so a run starting at
            // the first character gets Start 0.
            Run v = new Run
            {
                // Extract all the pieces that have defaults first because they may return null values and
                // the Extractor modules are only called if a filter is used or the filter is null.
                // Internally, all of the calls to a Filter's ShouldExtractX check for null filter
                // objects BUT not null property object. Therefore, if we call these Extractors before
                // the default items given to the constructor it could erroneously filter out the null
                // default properties and not set their values. Ideally, this would be fixed by erroring
                // on those functions if the given property is null, but it seems as though in this case
                // we don't have the exact same functionality as with a TextRange.  
                Start = ComSafeAccessor.TryGetAsNullable(() => textRange.Start)
                    .ConvertIfHasValue(start => start - 1),
                Length = ComSafeAccessor.TryGetAsNullable(() => textRange.Length)
            };

            if (ShouldExtractRunProp(filter, RunPropertyFilterType.Text))
            {
                v.Text = ComSafeAccessor.TryGet(() => textRange.Text);
            }

            if (ShouldExtractRunProp(filter, RunPropertyFilterType.RunFormat))
            {
                // The run language is read only with the format section, unlike the frame
                // language, which is always read.
                MsoLanguageID? languageId = ComSafeAccessor.TryGetAsNullable(() => textRange.LanguageID);
                v.RunFormat = new RunFormat
                {
                    Font = FontExtractor.Extract(textRange), LanguageID = languageId.HasValue
                        ? TextEnumConverter.ConvertLanguageID(languageId.Value)
                        : null
                };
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
        private static bool ShouldExtractParagraphProp(
            ParagraphFilterOptions filter,
            ParagraphPropertyFilterType property)
        {
            return filter?.ShouldExtract(property) ?? true;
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
        private static bool ShouldExtractRunProp(RunFilterOptions filter, RunPropertyFilterType property)
        {
            return filter?.ShouldExtract(property) ?? true;
        }
    }
}

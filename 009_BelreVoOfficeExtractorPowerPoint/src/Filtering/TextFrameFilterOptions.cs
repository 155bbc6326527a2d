/*
 * Decides which parts of a text frame get extracted, with paragraphs carrying their own nested
 * paragraph filter. A frame Include of false excludes everything. Otherwise, any child that is set
 * and not excluded limits extraction to such children. With none, every part passes unless
 * explicitly excluded.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class TextFrameFilterOptions : IOfficeExtractorFilter
    {
        public bool? Include { get; set; }

        public BasicFilterOptions Text { get; set; }

        public BasicFilterOptions TextFrameFormat { get; set; }
        
        /// <summary>
        /// ShouldExtract reads only its Include; paragraph-level choices are made by
        /// ParagraphFilterOptions.
        /// </summary>
        public ParagraphFilterOptions Paragraphs { get; set; }

        /// <summary>
        /// A Paragraphs child with Include null counts as positive, so setting it alone turns off
        /// Text and TextFrameFormat unless they are also set and not excluded.
        /// </summary>
        public bool HasAnyPositiveChildFilter => (Text != null && (Text.Include == null || Text.Include.GetValueOrDefault() == true))
            || (TextFrameFormat != null && (TextFrameFormat.Include == null || TextFrameFormat.Include.GetValueOrDefault() == true))
            || (Paragraphs != null && (Paragraphs.Include == null || Paragraphs.Include.GetValueOrDefault() == true));

        public bool ShouldExtract(TextFramePropertyFilterType property)
        {
            if (!Include.GetValueOrDefault(true)) return false;

            bool? value = property switch
            {
                TextFramePropertyFilterType.Text => Resolve(Text),
                TextFramePropertyFilterType.TextFrameFormat => Resolve(TextFrameFormat),
                TextFramePropertyFilterType.Paragraphs => Paragraphs == null ? (bool?)null : Paragraphs.Include.GetValueOrDefault(true),
                _ => (bool?)null
            };

            // Specifying a section filter will imply everything else is false even if set to null
            if (HasAnyPositiveChildFilter)
            {
                return value.GetValueOrDefault();
            }

            // Otherwise, everything is true unless explicitly set to false
            return value != false;
        }

        static bool? Resolve(BasicFilterOptions filter)
        {
            return filter == null ? (bool?)null : filter.Include.GetValueOrDefault(true);
        }
    }
}

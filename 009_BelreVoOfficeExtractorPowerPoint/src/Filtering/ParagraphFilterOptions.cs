/*
 * Decides which parts of a paragraph get extracted, with the runs part carrying its own nested run
 * filter. A paragraph Include of false excludes everything. Otherwise, any child that is set and
 * not excluded limits extraction to such children. With none, every part passes unless explicitly
 * excluded.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class ParagraphFilterOptions : IOfficeExtractorFilter
    {
        public bool? Include { get; set; }

        public BasicFilterOptions Text { get; set; }

        public BasicFilterOptions ParagraphFormat { get; set; }
        
        /// <summary>
        /// ShouldExtract reads only this filter's Include; the run-level choices are made by
        /// RunFilterOptions.
        /// </summary>
        public RunFilterOptions Runs { get; set; }

        public bool HasAnyPositiveChildFilter => (Text != null && (Text.Include == null || Text.Include.GetValueOrDefault() == true))
            || (ParagraphFormat != null && (ParagraphFormat.Include == null || ParagraphFormat.Include.GetValueOrDefault() == true))
            || (Runs != null && (Runs.Include == null || Runs.Include.GetValueOrDefault() == true));

        public bool ShouldExtract(ParagraphPropertyFilterType property)
        {
            // Paragraph-level exclusion wins over every child.
            if (!Include.GetValueOrDefault(true)) return false;

            bool? value = property switch
            {
                ParagraphPropertyFilterType.Text => Resolve(Text),
                ParagraphPropertyFilterType.ParagraphFormat => Resolve(ParagraphFormat),
                ParagraphPropertyFilterType.Runs => Runs == null ? (bool?)null : Runs.Include.GetValueOrDefault(true),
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

        /// <summary>
        /// A null child gives null, meaning unset; a present child with a null Include counts as
        /// true.
        /// </summary>
        static bool? Resolve(BasicFilterOptions filter)
        {
            return filter == null ? (bool?)null : filter.Include.GetValueOrDefault(true);
        }
    }
}

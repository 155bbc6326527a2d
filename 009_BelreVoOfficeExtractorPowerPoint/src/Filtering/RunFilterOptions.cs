/*
 * Decides whether a run's text and its format get extracted, using three-state rules. A run
 * Include of false excludes both. Otherwise, a set child that is not excluded limits extraction to
 * such children. With none, both pass unless explicitly excluded.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class RunFilterOptions : IOfficeExtractorFilter
    {
        public bool? Include { get; set; }

        public BasicFilterOptions Text { get; set; }

        public BasicFilterOptions RunFormat { get; set; }

        public bool HasAnyPositiveChildFilter => (Text != null && (Text.Include == null || Text.Include.GetValueOrDefault() == true))
            || (RunFormat != null && (RunFormat.Include == null || RunFormat.Include.GetValueOrDefault() == true));

        public bool ShouldExtract(RunPropertyFilterType property)
        {
            if (!Include.GetValueOrDefault(true)) return false;

            bool? value = property switch
            {
                RunPropertyFilterType.Text => Resolve(Text),
                RunPropertyFilterType.RunFormat => Resolve(RunFormat),
                _ => (bool?)null
            };

            // Specifying a section filter will imply everything else is false even if set to null
            if (HasAnyPositiveChildFilter)
            {
                // Example: Text set with Include true and RunFormat null gives true for Text and
                // false for RunFormat.
                return value.GetValueOrDefault();
            }

            // Otherwise, everything is true unless explicitly set to false
            return value != false;
        }

        /// <summary>
        /// Maps a missing child to null and a present one to its Include, defaulting to true.
        /// </summary>
        static bool? Resolve(BasicFilterOptions filter)
        {
            return filter == null ? (bool?)null : filter.Include.GetValueOrDefault(true);
        }
    }
}

/*
 * Provides the property filter shared by every shape-section option type: a three-state Include
 * for the whole section plus one optional child per shape property, including nested text-frame
 * and table filters. ShouldExtract answers for one property using an allow-list rule. Once any
 * child is set and not excluded, only such children pass; otherwise everything passes unless
 * explicitly excluded. Choosing which shapes to visit is left to derived types. GetChildShapeIds
 * lets a derived filter name child shape identifiers under a given parent slide and shape.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
using System.Collections.Generic;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public abstract class ShapeSectionFilterOptions : IOfficeExtractorFilter
    {
        public bool? Include { get; set; }

        /// <summary>
        /// Resolved under ShapePropertyFilterType.Table. Here only its own Include is read, not its
        /// inner settings.
        /// </summary>
        public TableContentFilterOptions TableFilter { get; set; }

        /// <summary>
        /// Only its Include is read by ShouldExtract; its inner flags are evaluated by
        /// TextFrameFilterOptions itself.
        /// </summary>
        public TextFrameFilterOptions TextFrame { get; set; }

        public BasicFilterOptions Fill { get; set; }

        public BasicFilterOptions Border { get; set; }

        public BasicFilterOptions Tags { get; set; }

        public BasicFilterOptions Glow { get; set; }

        public BasicFilterOptions Reflection { get; set; }

        public BasicFilterOptions Shadow { get; set; }

        public BasicFilterOptions SoftEdge { get; set; }

        public BasicFilterOptions Callout { get; set; }

        public BasicFilterOptions TextEffectFormat { get; set; }

        public BasicFilterOptions PictureFormat { get; set; }

        public BasicFilterOptions Chart { get; set; }

        public BasicFilterOptions ConnectorFormat { get; set; }

        public BasicFilterOptions PlaceholderFormat { get; set; }

        /// <summary>
        /// True when at least one child is non-null with Include null or true. Children left null,
        /// or set with Include false, do not count, so a filter made only of exclusions stays in
        /// default-allow mode.
        /// </summary>
        public bool HasAnyPositiveChildFilter => (TextFrame != null && (TextFrame.Include == null || TextFrame.Include.GetValueOrDefault() == true))
            || (TableFilter != null && (TableFilter.Include == null || TableFilter.Include.GetValueOrDefault() == true))
            || (Fill != null && (Fill.Include == null || Fill.Include.GetValueOrDefault() == true))
            || (Border != null && (Border.Include == null || Border.Include.GetValueOrDefault() == true))
            || (Tags != null && (Tags.Include == null || Tags.Include.GetValueOrDefault() == true))
            || (Glow != null && (Glow.Include == null || Glow.Include.GetValueOrDefault() == true))
            || (Reflection != null && (Reflection.Include == null || Reflection.Include.GetValueOrDefault() == true))
            || (Shadow != null && (Shadow.Include == null || Shadow.Include.GetValueOrDefault() == true))
            || (SoftEdge != null && (SoftEdge.Include == null || SoftEdge.Include.GetValueOrDefault() == true))
            || (Callout != null && (Callout.Include == null || Callout.Include.GetValueOrDefault() == true))
            || (TextEffectFormat != null && (TextEffectFormat.Include == null || TextEffectFormat.Include.GetValueOrDefault() == true))
            || (PictureFormat != null && (PictureFormat.Include == null || PictureFormat.Include.GetValueOrDefault() == true))
            || (Chart != null && (Chart.Include == null || Chart.Include.GetValueOrDefault() == true))
            || (ConnectorFormat != null && (ConnectorFormat.Include == null || ConnectorFormat.Include.GetValueOrDefault() == true))
            || (PlaceholderFormat != null && (PlaceholderFormat.Include == null || PlaceholderFormat.Include.GetValueOrDefault() == true));

        public bool ShouldExtract(ShapePropertyFilterType property)
        {
            // A section Include of false overrides every child, even ones set to true.
            if (!Include.GetValueOrDefault(true)) return false;

            // Enum values without a case resolve to null, so they pass in default-allow mode and
            // fail in allow-list mode.
            bool? value = property switch
            {
                ShapePropertyFilterType.TextFrame => TextFrame == null ? (bool?)null : TextFrame.Include.GetValueOrDefault(true),
                ShapePropertyFilterType.Table => TableFilter == null ? (bool?)null : TableFilter.Include.GetValueOrDefault(true),
                ShapePropertyFilterType.Fill => Resolve(Fill),
                ShapePropertyFilterType.Border => Resolve(Border),
                ShapePropertyFilterType.Tags => Resolve(Tags),
                ShapePropertyFilterType.Glow => Resolve(Glow),
                ShapePropertyFilterType.Reflection => Resolve(Reflection),
                ShapePropertyFilterType.Shadow => Resolve(Shadow),
                ShapePropertyFilterType.SoftEdge => Resolve(SoftEdge),
                ShapePropertyFilterType.Callout => Resolve(Callout),
                ShapePropertyFilterType.TextEffectFormat => Resolve(TextEffectFormat),
                ShapePropertyFilterType.PictureFormat => Resolve(PictureFormat),
                ShapePropertyFilterType.Chart => Resolve(Chart),
                ShapePropertyFilterType.ConnectorFormat => Resolve(ConnectorFormat),
                ShapePropertyFilterType.PlaceholderFormat => Resolve(PlaceholderFormat),
                _ => (bool?)null
            };

            // Specifying a section filter will imply everything else is false even if set to null
            if (HasAnyPositiveChildFilter)
            {
                // Example: Fill set with Include null and everything else null gives true for Fill
                // and false for Shadow. Setting only Shadow, with Include false, instead gives
                // false for Shadow and true for Fill.
                return value.GetValueOrDefault();
            }

            // Otherwise, everything is true unless explicitly set to false
            return value != false;
        }

        /// <summary>
        /// The base answer is null, meaning no child identifiers are named; ShapesFilterOptions
        /// overrides it from its shape references.
        /// </summary>
        public virtual ICollection<string> GetChildShapeIds(string parentSlideId, string parentShapeId)
        {
            return null;
        }

        /// <summary>
        /// A null child becomes null so the mode rule decides; a present child defaults to true
        /// when its Include is unset.
        /// </summary>
        static bool? Resolve(BasicFilterOptions filter)
        {
            return filter == null ? (bool?)null : filter.Include.GetValueOrDefault(true);
        }
    }
}

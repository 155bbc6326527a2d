/*
 * Decides which parts of a design get extracted from three-state Include flags on the design and
 * on each child option. An Include of false on the design turns off every part. Otherwise, any
 * child that is set and not explicitly excluded switches to allow-list mode, where only such
 * children are extracted. With no such child, every part is extracted unless its own Include is
 * false.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering
{
    public class DesignsFilterOptions : IOfficeExtractorFilter
    {
        public bool? Include { get; set; }

        public BasicFilterOptions FontSchema { get; set; }

        public BasicFilterOptions ColorSchema { get; set; }

        public BasicFilterOptions TextStyles { get; set; }

        public MasterShapesFilterOptions MasterShapes { get; set; }

        public CustomLayoutsFilterOptions CustomLayouts { get; set; }

        /// <summary>
        /// A child counts when it is non-null and its Include is null or true; a child present with
        /// Include false does not.
        /// </summary>
        public bool HasAnyPositiveChildFilter => (FontSchema != null && (FontSchema.Include == null || FontSchema.Include.GetValueOrDefault() == true))
            || (ColorSchema != null && (ColorSchema.Include == null || ColorSchema.Include.GetValueOrDefault() == true))
            || (TextStyles != null && (TextStyles.Include == null || TextStyles.Include.GetValueOrDefault() == true))
            || (MasterShapes != null && (MasterShapes.Include == null || MasterShapes.Include.GetValueOrDefault() == true))
            || (CustomLayouts != null && (CustomLayouts.Include == null || CustomLayouts.Include.GetValueOrDefault() == true));

        public bool ShouldExtract(DesignPropertyFilterType property)
        {
            // Unknown property values map to null, so they follow the same default as an unset
            // child.
            if (!Include.GetValueOrDefault(true)) return false;

            var value = property switch
            {
                DesignPropertyFilterType.FontSchema => FontSchema == null ? (bool?)null : FontSchema.Include.GetValueOrDefault(true),
                DesignPropertyFilterType.ColorSchema => ColorSchema == null ? (bool?)null : ColorSchema.Include.GetValueOrDefault(true),
                DesignPropertyFilterType.TextStyles => TextStyles == null ? (bool?)null : TextStyles.Include.GetValueOrDefault(true),
                DesignPropertyFilterType.MasterShapes => MasterShapes == null ? (bool?)null : MasterShapes.Include.GetValueOrDefault(true),
                DesignPropertyFilterType.CustomLayouts => CustomLayouts == null ? (bool?)null : CustomLayouts.Include.GetValueOrDefault(true),
                _ => (bool?)null
            };

            // Specifying a section filter will imply everything else is false even if set to null
            if (HasAnyPositiveChildFilter)
            {
                // Example: with only FontSchema set and its Include null, FontSchema gives true
                // and ColorSchema, whose value is null, gives false.
                return value.GetValueOrDefault();
            }

            // Otherwise, everything is true unless explicitly set to false
            return value != false;
        }
    }
}

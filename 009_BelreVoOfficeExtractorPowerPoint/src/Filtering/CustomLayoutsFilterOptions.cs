namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering {

    #region Usings

    using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
    using System;
    using System.Collections.Generic;

    #endregion

    /// <summary>
    /// Filtering setup for CustomLayouts extraction
    /// </summary>
    public class CustomLayoutsFilterOptions : IOfficeExtractorFilter {

        #region Properties

        /// <summary>
        /// Used to specify which custom layouts should be extracted from a presentation.
        /// </summary>
        public Boolean? Include { get; set; }
        /// <summary>
        /// List of custom layout names to be included. All layouts will be extracted if this is not set.
        /// </summary>
        public IList<String> Names { get; set; }
        /// <summary>
        /// Background.
        /// </summary>
        public BasicFilterOptions Background { get; set; }
        /// <summary>
        /// HeadersFooters.
        /// </summary>
        public BasicFilterOptions HeadersFooters { get; set; }
        /// <summary>
        /// Shapes.
        /// </summary>
        public LayoutShapesFilterOptions Shapes { get; set; }
        /// <summary>
        /// True when at least one child filter is set and its Include is not explicitly false.
        /// </summary>
        public Boolean HasAnyPositiveChildFilter =>
            (this.Background != null && this.Background.Include != false)
            || (this.HeadersFooters != null && this.HeadersFooters.Include != false)
            || (this.Shapes != null && this.Shapes.Include != false)
        ;

        #endregion

        #region Methods

        /// <summary>
        /// True when <paramref name="layoutName"/> should be extracted (<see cref="Include"/> not false and name matches Names filter when configured).
        /// </summary>
        public Boolean ShouldExtractLayout(String layoutName) {
            // Include false overrides Names and every child filter. Null counts as true.
            if (this.Include == false)
                return false;

            // A null Names list matches every layout, including a null name. An empty list matches
            // none, and matching is by the list's own Contains, so case must agree.
            return this.Names == null
                || (layoutName != null && this.Names.Contains(layoutName));
        }

        /// <summary>
        /// True when the requested child property should be extracted given filter rules.
        /// </summary>
        public Boolean ShouldExtract(CustomLayoutPropertyFilterType property) {
            if (this.Include == false)
                return false;

            // Each child resolves to null when unset, true when set with Include null or true, and
            // false only when Include is false. Shapes is resolved inline because it is a
            // LayoutShapesFilterOptions.
            Boolean? effective = property switch {
                CustomLayoutPropertyFilterType.Background => Resolve(this.Background),
                CustomLayoutPropertyFilterType.HeadersFooters => Resolve(this.HeadersFooters),
                CustomLayoutPropertyFilterType.Shapes => this.Shapes == null ? default(Boolean?) : this.Shapes.Include ?? true,
                _ => null
            };

            // Once any child filter is set and not switched off, the filter works as an
            // allow-list, so an unset child means skip. Example: only Shapes set, so Background
            // resolves to null and returns false.
            if (this.HasAnyPositiveChildFilter)
                return effective ?? false;

            // With no positive child filter, everything is extracted except children set with
            // Include false, and values outside the switch fall through to null and return true.
            return effective != false;
        }

        /// <summary>
        /// A child given without Include counts as on, so setting a child is enough to opt it in.
        /// </summary>
        private static Boolean? Resolve(BasicFilterOptions filter) => filter == null ? default(Boolean?) : filter.Include ?? true;

        #endregion
    }
}

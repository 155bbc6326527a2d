namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering {

    #region Usings

    using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering.Enums;
    using System;

    #endregion

    /// <summary>
    /// Filtering setup for Presentation extraction
    /// </summary>
    public class PresentationFilterOptions : IOfficeExtractorFilter {

        #region Properties

        /// <summary>
        /// It can be used to take an early exit and do not extract anything when it is set to false. 
        /// Any child filters values will be ignored in this case.
        /// </summary>
        public Boolean? Include { get; set; }
        /// <summary>
        /// Source.
        /// </summary>
        public BasicFilterOptions Source { get; set; }
        /// <summary>
        /// ExtraColors.
        /// </summary>
        public BasicFilterOptions ExtraColors { get; set; }
        /// <summary>
        /// Tags.
        /// </summary>
        public BasicFilterOptions Tags { get; set; }
        /// <summary>
        /// BuiltInDocumentProperties.
        /// </summary>
        public BasicFilterOptions BuiltInDocumentProperties { get; set; }
        /// <summary>
        /// CustomDocumentProperties.
        /// </summary>
        public BasicFilterOptions CustomDocumentProperties { get; set; }
        /// <summary>
        /// PageSetup.
        /// </summary>
        public BasicFilterOptions PageSetup { get; set; }
        /// <summary>
        /// Runtime.
        /// </summary>
        public BasicFilterOptions Runtime { get; set; }
        /// <summary>
        /// Sections.
        /// </summary>
        public BasicFilterOptions Sections { get; set; }
        /// <summary>
        /// SlideShowSettings.
        /// </summary>
        public BasicFilterOptions SlideShowSettings { get; set; }
        /// <summary>
        /// True when at least one child filter is set and its Include is not explicitly false.
        /// </summary>
        public Boolean HasAnyPositiveChildFilter =>
            (this.Source != null && this.Source.Include != false)
            || (this.ExtraColors != null && this.ExtraColors.Include != false)
            || (this.Tags != null && this.Tags.Include != false)
            || (this.BuiltInDocumentProperties != null && this.BuiltInDocumentProperties.Include != false)
            || (this.CustomDocumentProperties != null && this.CustomDocumentProperties.Include != false)
            || (this.PageSetup != null && this.PageSetup.Include != false)
            || (this.Runtime != null && this.Runtime.Include != false)
            || (this.Sections != null && this.Sections.Include != false)
            || (this.SlideShowSettings != null && this.SlideShowSettings.Include != false)
        ;

        #endregion

        #region Methods

        /// <summary>
        /// True when the requested child property should be extracted.
        /// </summary>
        public Boolean ShouldExtract(PresentationPropertyFilterType property) {

            // Include false stops everything, whatever the child filters say. Null behaves like
            // true.
            if (this.Include == false)
                return false;

            // Every child filter maps through Resolve, so a new property type needs its own arm
            // here and a matching term in HasAnyPositiveChildFilter, or it is treated as unset.
            Boolean? effective = property switch {
                PresentationPropertyFilterType.Source => Resolve(this.Source),
                PresentationPropertyFilterType.ExtraColors => Resolve(this.ExtraColors),
                PresentationPropertyFilterType.Tags => Resolve(this.Tags),
                PresentationPropertyFilterType.BuiltInDocumentProperties => Resolve(this.BuiltInDocumentProperties),
                PresentationPropertyFilterType.CustomDocumentProperties => Resolve(this.CustomDocumentProperties),
                PresentationPropertyFilterType.PageSetup => Resolve(this.PageSetup),
                PresentationPropertyFilterType.Runtime => Resolve(this.Runtime),
                PresentationPropertyFilterType.Sections => Resolve(this.Sections),
                PresentationPropertyFilterType.SlideShowSettings => Resolve(this.SlideShowSettings),
                _ => null
            };

            // Any set child that is not switched off turns the other children into opt-in.
            // Example: only Tags with Include null means Tags returns true and PageSetup, being
            // unset, returns false.
            if (this.HasAnyPositiveChildFilter)
                return effective ?? false;

            // No positive child filter, so only children set with Include false are skipped. An
            // enum value missing from the switch resolves to null and is extracted here, but
            // skipped in the branch above.
            return effective != false;
        }

        /// <summary>
        /// A child given without Include counts as on, so merely setting a child opts it in.
        /// </summary>
        private static Boolean? Resolve(BasicFilterOptions filter) => filter == null ? default(Boolean?) : filter.Include ?? true;

        #endregion
    }
}

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Filtering {
    using System;

    /// <summary>
    /// Basic on/off filter
    /// </summary>
    public class BasicFilterOptions : IOfficeExtractorFilter {

        /// <summary>
        /// Flag to command extraction
        /// </summary>
        public Boolean? Include { get; set; }
    }
}

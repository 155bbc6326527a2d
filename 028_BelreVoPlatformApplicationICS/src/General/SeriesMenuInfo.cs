/*
 * Holds, as a plain value with no logic of its own, flags for which series menu actions are
 * supported. It also holds setting values such as currency, frequency, y axis and composite
 * options, and drawing tool names.
 */
namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// As a struct it is copied on assignment, so setting a property on a copy leaves the original
    /// unchanged. A default instance has every flag false, every string null and every enum at its
    /// zero value.
    /// </summary>
    public struct SeriesMenuInfo
    {
        public bool SupportsDuplicate { get; set; }
        public bool SupportsRemove { get; set; }
        public bool SupportsAddSeries { get; set; }

        public bool SupportsChangeCurrency { get; set; }
        public string CurrencySetting { get; set; }

        public bool SupportsAnnotation { get; set; }
        public bool SuportsDrawStyle { get; set; }
        public bool SuportsFrequency { get; set; }
        public bool SupportsYAxis { get; set; }
        public bool SupportsPeriod { get; set; }
        public bool SupportsFiscal { get; set; }
        public bool SupportsParallelCopy { get; set; }
        public bool SupportsCompositeWeightings { get; set; }
        public bool SupportsCompositeReturns { get; set; }
        public bool SupportsCreateTimeSeries { get; set; }
        public Drawings.DrawingTools DrawingToolType { get; set; }
        public bool IsDrawingTool { get; set; }
        public string SingleToolName { get; set; }
        public string PluralToolName { get; set; }
        public bool SupportsRemoveTool { get; set; }
        public bool SupportsStrech { get; set; }
        public bool SupportsTransformations { get; set; }
        public bool IsAuditable { get; set; }
        public bool IsCompSeries { get; set; }
        public bool IsExtended { get; set; }
        /// <summary>
        /// These identify the series, and stay null unless assigned.
        /// </summary>
        public string GroupName { get; set; }
        public string SeriesId { get; set; }
        public FrequencySetting Frequency { get; set; }
        public AxisType YAxis { get; set; }
        public CompositeWeightingOptions CompositeWeightings { get; set; }
        public CompositeReturnsOptions CompositeReturns { get; set; }
    }
}

namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Callout format type (PowerPoint.PpCalloutType).
    /// </summary>
    public enum CalloutType
    {
        /// <summary>
        /// Default numbering starting at 0, so values are not tied to PpCalloutType numbers.
        /// </summary>
        Mixed,
        CalloutOne,
        CalloutTwo,
        CalloutThree,
        CalloutFour,
        Unknown
    }
}

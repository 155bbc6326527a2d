namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// The keys for transformation that we use
    /// </summary>
    public static class TransformationKeys
    {
        /// <summary>
        /// The Value key for transformation 
        /// </summary>
        public const string ValueKey = "Value";

        /// <summary>
        /// The EmaHistoricalValue key for transformation 
        /// </summary>
        public const string EmaHistoricalValueKey = "EmaHistoricalInputValue";
    }
}

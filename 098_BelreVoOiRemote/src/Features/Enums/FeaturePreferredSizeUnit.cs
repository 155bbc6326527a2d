namespace BelreVo.OiRemote.Features.Enums
{
    /// <summary>
    ///     Indicates measurement units.
    /// </summary>
    public enum FeaturePreferredSizeUnit
    {
        /// <summary>
        ///     Pixels.
        /// </summary>
        Pixels,

        /// <summary>
        ///     Relative percentage (relative to screen size).
        /// </summary>
        Percent
    }
}

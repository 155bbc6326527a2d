namespace BelreVo.Utilities.Atlas.Themes.Fusion.Components
{
    /// <summary>
    /// Defines the available vertical densities for the HorizontalSelect control.
    /// </summary>
    public enum HorizontalSelectDensity
    {
        /// <summary>
        /// Compact vertical height
        /// </summary>
        Compact,

        /// <summary>
        /// Standard vertical height
        /// </summary>
        Standard
    }
}

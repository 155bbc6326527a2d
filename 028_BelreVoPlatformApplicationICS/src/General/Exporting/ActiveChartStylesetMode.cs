namespace BelreVo.Platform.Application.ICS.General.Exporting
{
    /// <summary>
    /// Current follows the screen stylesheet; Explicit always uses a chosen one.
    /// </summary>
    public enum ActiveChartStylesetMode
    {
        /// <summary>
        /// When active, the current stylesheet active on the screen is used when exporting charts from the LaTeX tab.
        /// </summary>
        Current,
        /// <summary>
        /// Used when we need to always select an explicit stylesheet irrespective of the current stylesheet on the screen.
        /// </summary>
        Explicit
    }
}

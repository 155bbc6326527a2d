namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Source of features.
    /// </summary>
    public interface IFeaturesSource
    {
        /// <summary>
        /// The set of features currently offered; read it again rather than caching it.
        /// </summary>
        Features AvailableFeatures { get; }
    }
}

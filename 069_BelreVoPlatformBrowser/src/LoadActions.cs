namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Actions that are related to loading stuff into the browser
    /// </summary>
    public interface LoadActions
    {
        /// <summary>
        /// Reloads the load target from the network. Honors cache settings from the network.
        /// </summary>
        void Reload();

        /// <summary>
        /// Reloads the load target from the network. Ignores cache settings from the network.
        /// </summary>
        void ForceReload();

        /// <summary>
        /// Stops loading of anything.
        /// </summary>
        void Stop();

        /// <summary>
        /// Refreshes content from the network without reloading the html from the network.
        /// </summary>
        void Refresh();
    }
}

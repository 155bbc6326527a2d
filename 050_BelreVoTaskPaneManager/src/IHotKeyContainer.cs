namespace BelreVo.TaskPane.Manager
{
    /// <summary>
    /// Containers that own hotkeys implement this to connect them when asked.
    /// </summary>
    public interface IHotKeyContainer
    {
        /// <summary>
        /// Ask the container to connect any hotkeys as it sees fit.
        /// </summary>
        void ConnectHotKeys();
    }
}

namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Provides a wrapper for Excel event handling where "selection changed" equals
    /// "active cell context change".
    /// </summary>
    public interface IContextChangedSubscriptionShim
    {
        /// <summary>
        /// Enable event handling for context change events.
        /// </summary>
        void Enable();

        /// <summary>
        /// Disable event handling for context change events.
        /// </summary>
        void Disable();
    }
}

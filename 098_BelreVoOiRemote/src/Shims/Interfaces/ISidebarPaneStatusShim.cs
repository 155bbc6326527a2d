namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Interface for accessing <see cref="BelreVo.Interop.CoiDirector.ICoiDirectorExternal2.GetPaneStatus" />.
    /// </summary>
    public interface ISidebarPaneStatusShim
    {
        /// <summary>
        /// Whether the Sidebar is visible.
        /// </summary>
        bool SidebarVisible { get; }

        /// <summary>
        /// Whether the Oi Remote Sidebar add-in is selected in the Sidebar.
        /// </summary>
        bool PaneSelected { get; }

        /// <summary>
        /// Whether the Oi Remote Sidebar add-in is active.
        /// </summary>
        bool PaneActive { get; }

        /// <summary>
        /// Whether the Oi Remote Sidebar add-in tab is visible in the Sidebar.
        /// </summary>
        bool PaneTabVisible { get; }

        /// <summary>
        /// Whether Oi Remote should broadcast selection changed events.
        /// </summary>
        /// <remarks>
        /// This is effectively PacePacketListening.  Decoupled from PacePacketListening
        /// for ease of testing.
        /// </remarks>
        bool BroadcastSelectionChanged { get; }
    }
}

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model.TopPanelPlugins
{
    /// <summary>
    /// The user may "enable" a plugin by calling RequestUpdate
    /// and passing it a DataRequestGroup. This group will be loaded alongside the rest of the FQL requests
    /// if the plugin is required.
    /// </summary>
    public interface ITopPanelPlugin
    {
        /// <summary>
        /// Adds this plugin's requests to the group so they load with the other FQL requests.
        /// </summary>
        void RequestUpdate(DataRequestGroup fqlRequests);
        void ProcessUpdate(DataRequestGroup fqlRequests);
        /// <summary>
        /// Decides from the loaded data whether this plugin is required at all.
        /// </summary>
        bool IsNeeded(ICS_Data data);
    }
}

/*
 * A top panel plugin that makes no requests, processes nothing and reports itself as needed for no
 * data.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model.TopPanelPlugins
{
    public class NoTopPanelPlugin : ITopPanelPlugin
    {
        public void RequestUpdate(DataRequestGroup fqlRequests)
        {
        }

        public void ProcessUpdate(DataRequestGroup fqlRequests)
        {
        }

        public bool IsNeeded(ICS_Data data)
        {
            return false;
        }
    }
}

using BelreVo.TaskPane.Panes.OutlookMain.Utilities;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    /// <summary>
    /// Pairs one client with its host. SioClient may be replaced, so resolve it through this host
    /// each time it is needed.
    /// </summary>
    public interface ISioClientHost
    {
        /// <summary>
        /// Description of the hosted SIO client that appears in auto-detection list
        /// in the SIO client host container.
        /// </summary>
        string SioHostDescription { get; set; }

        /// <summary>
        /// Hosted SIO client.
        /// </summary>
        ISioClient SioClient { get; }

        /// <summary>
        /// Signal to request a closure of this SIO client. Does not take effect directly.
        /// </summary>
        void RequestSioHostClosure();
        
    } ; 

}

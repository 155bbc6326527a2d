using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    /// <summary>
    /// One hosted web client. Its ActiveStateName changes are signalled through
    /// ActiveStateNameUpdated, so callers should re-read the value on that event rather than
    /// caching it.
    /// </summary>
    public interface ISioClient
    {
        /// <summary>
        /// Client that contains this SIO.
        /// </summary>
        ISioClientHost SioClientHost { get; }

        /// <summary>
        /// Name of this SIO.
        /// </summary>
        string SioClientName { get; }

        /// <summary>
        /// State of client reported by HTML.
        /// </summary>
        string ActiveStateName { get; }

        /// <summary>
        /// Event handler for when active state name is updated
        /// </summary>
        event EventHandler<EventArgs> ActiveStateNameUpdated;

        /// <summary>
        /// Event handler for when the page is loaded
        /// </summary>
        event EventHandler<OnPageLoadEndedArgs> OnPageLoadEnded;

        /// <summary>
        /// Establishes a bidirectional link to the Outlook task pane Sidebar In Outlook context.
        /// </summary>
        /// <param name="link"></param>
        void ConnectSioLink(ISidebarInOutlookLink link);

        /// <summary>
        /// Disconnects all open connections to Sidebar In Outlook.
        /// </summary>
        void DisconnectSioLink();

    }
}

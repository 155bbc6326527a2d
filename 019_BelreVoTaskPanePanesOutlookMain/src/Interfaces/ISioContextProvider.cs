using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    /// <summary>
    /// SioContext is a live object that is never replaced, so holders can keep the reference across
    /// changes of ActiveSioClient.
    /// </summary>
    public interface ISioContextProvider
    {
        /// <summary>
        /// Reference to the currently active SIO client
        /// </summary> 
        ISioClient ActiveSioClient { get; }
        
        /// <summary>
        /// Event triggered whenever the active SIO client changes..
        /// </summary>
        event EventHandler<EventArgs> ActiveSioClientChanged;

        /// <summary>
        /// The SIO context Live Property. 
        /// Either delegates directly to an active SIO client (if any) or returns an empty SIO context.
        /// Note that implementations of the SioContext are never destroyed, which allows for link consistency.
        /// </summary>
        ISioContext SioContext { get; }

    } ; 

}

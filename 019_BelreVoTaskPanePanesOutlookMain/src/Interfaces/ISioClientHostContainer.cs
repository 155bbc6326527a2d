using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces
{
    /// <summary>
    /// General SIO client host retains an appropriate SIO client to respond
    /// to a state in the host (e.g. show HTML content in the outlook pane
    /// or switch to Outlook-native UX.)
    /// </summary>
    public interface ISioClientHostContainer
    {
        /// <summary>
        /// The currently active SIO Client Host
        /// </summary>
        ISioClientHost ActiveSioClientHost { get; }

        /// <summary>
        /// Raised after ActiveSioClientHost changes; subscribers should read the property again,
        /// since the event args carry no data.
        /// </summary>
        event EventHandler<EventArgs> ActiveSioClientHostChanged;       

    } ; 

}

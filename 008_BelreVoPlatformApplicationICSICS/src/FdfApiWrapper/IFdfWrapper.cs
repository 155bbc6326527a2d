using System;
using System.Linq;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    using BelreVo.Interop.EvdaRex;

    /// <summary>
    /// OnMessage event handler delegate
    /// </summary>
    /// <param name="tag">request tag for the response message from RM</param>
    /// <param name="rtMessage"><see cref="IRT_Message"/> raw message</param>
    public delegate void OnMessageEventHandler(int tag, IRT_Message rtMessage);

    /// <summary>
    /// OnControl event handler delegate
    /// </summary>
    /// <param name="isConnected">Connection status of workstation to RM</param>
    /// <param name="rtMessage"><see cref="IRT_Message"/> raw message</param>
    public delegate void OnControlEventHandler(bool isConnected, IRT_Message rtMessage);

    // Interface that defines the FdfWrapper class.
    public interface IFdfWrapper : IDisposable
    {
        #region Methods

        /// <summary>
        /// Establishes connection to RealTime services.
        /// Registers itself if the machine is not in the list of registered services
        /// </summary>
        /// <param name="asyncConnect">A flag which tells us if the FDF connect method needs to be asynchronous.
        /// The default value is a synchronous connect.</param>
        /// <returns>returns true on successful connection, false otherwise</returns>
        bool Connect(bool asyncConnect = false);

        /// <summary>
        /// To unregister the rtserver from the registry
        /// </summary>
        /// <param name="keepRegistration">Whether to keep the registration of the rtserver.</param>
        /// <returns>returns true is unregistered</returns>
        bool Disconnect(bool keepRegistration = false);

        /// <summary>
        /// Connection status of client with Real-time server.
        /// </summary>
        /// <returns>True if connected; false otherwise</returns>
        bool IsConnected();

        /// <summary>
        /// Connection status of underlying client app with PA workstation.
        /// </summary>
        /// <returns>True if connected; false otherwise</returns>
        bool WorkstationConnection();

        /// <summary>
        /// To cancel an active request with RealTime server
        /// </summary>
        /// <param name="tag">Tag corresponding to the request that needs cancelation</param>
        /// <returns>true on success; false otherwise</returns>
        bool Cancel(int tag);

        /// <summary>
        /// To send a Request to RealTime server
        /// </summary>
        /// <param name="key">Contains a key (constructed by <see cref="IRT_ClientApp.CreateKey"/>)</param>
        /// <param name="snapshotOnly">
        /// True if a snapshot response is requested
        /// False otherwise. If snapshot data is available, gets the most recent data and then processes updates, if any.
        /// If snapshot data is not available, it is still gets the recent data and stream updates accordingly.
        /// default = true (recommended)
        /// </param>
        /// <param name="options">Fetch options can be dlname, scales delimited by commas</param>
        /// <param name="isPending">
        /// True if connection to Real-time client is not yet established; use <see cref="OnControlEventHandler"/>.
        /// The request is buffered until there is a control event which raises <see cref="OnControlEventHandler"/>.
        /// False if the connection is active and the connection state (through control events) remains unchanged.
        /// This is useful if connection is lost and is going to auto-reconnect.
        /// </param>
        /// <returns>Greater than 0 tag for sucessful request, 0 otherwise.</returns>
        int Request(string key, bool snapshotOnly, string options, out bool isPending);

        /// <summary>
        /// Loads the field map from service
        /// </summary>
        /// <returns>returns true if successfully loads the fields and fdsTimeServiceis added to fieldmap</returns>
        bool LoadFieldMap();

        #endregion

        #region Events

        /// <summary>
        /// Raised when response from the client is ready
        /// </summary>
        event OnMessageEventHandler OnMessage;

        #endregion

        /// <summary>
        /// Returns a Task instead of blocking until the messages are flushed. Callers must await
        /// it, or read Result, before they rely on the returned IRT_Message. Unlike OnMessage, this
        /// result carries no request tag, so the caller cannot match it to a Request call by tag.
        /// Because the interface extends IDisposable, a caller should not call this after Dispose,
        /// since the shown code makes no guarantee about the underlying connection at that point.
        /// When several messages are pending, the Task still yields only one IRT_Message. Callers
        /// that need every response should take them from the OnMessage event instead, where each
        /// message arrives with the tag that Request returned. A tag of 0 from Request marks a
        /// failed request, so no OnMessage tag should ever be 0 for a request that was accepted.
        /// </summary>
        Task<IRT_Message> FlushMessages();
    }
}

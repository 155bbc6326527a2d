/*
 * This wraps one feed object that Feed.Create makes on first use and passes calls through with
 * small guards. Disconnect, IsConnected, Cancel and Dispose never create the feed, while Connect,
 * WorkstationConnection, Request and LoadFieldMap do. Each feed message is stored as the last
 * message under a lock, then raised on OnMessage with its tag, and FlushMessages returns that
 * stored message. Connecting runs inside snapshot scopes of the startup timer.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Core;
using log4net;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    /// <summary>
    /// The real-time feed (FDF) behind <see cref="IFdfWrapper"/>: subscriptions by ticker, messages
    /// raised with the tag of their subscription.
    /// </summary>
    public sealed class FdfClassWrapper : IFdfWrapper
    {
        /// <summary>
        /// Every subscription request is sent to this service name.
        /// </summary>
        private const string RealTimeService = "FDS1";
        private static readonly ILog Log = LogManager.GetLogger(typeof(FdfClassWrapper));

        private readonly IStartupTimer _timer;
        private readonly string _fieldMapLocation;
        private readonly object _lastMessageLock = new object();
        private FDF _fdf;
        private IRT_Message _lastMessage;
        private bool _isDisposed;

        public FdfClassWrapper(IStartupTimer timer, string fieldMapLocation)
        {
            Contract.Requires(timer != null);

            _timer = timer;
            // A null location is passed to load_field_map as an empty string.
            _fieldMapLocation = fieldMapLocation ?? string.Empty;
        }

        public event OnMessageEventHandler OnMessage;

        /// <summary>
        /// The feed is created on first use, so a wrapper that is never connected costs nothing.
        /// </summary>
        private FDF Fdf
        {
            get
            {
                if (_fdf == null)
                {
                    _fdf = Feed.Create();
                    // The handler is attached once, when the feed is created.
                    _fdf.OnMessage += OnFdfMessage;
                }
                return _fdf;
            }
        }

        private void OnFdfMessage(int tag, RT_Message msg)
        {
            lock (_lastMessageLock)
            {
                _lastMessage = msg;
            }
            OnMessage?.Invoke(tag, msg);
        }

        /// <summary>
        /// The scope guard covers only the connect call, and the result is the connection state
        /// read after it.
        /// </summary>
        public bool Connect(bool asyncConnect = false)
        {
            using (_timer.CreateSnapshotScopeGuard("Connecting to the real-time feed"))
            {
                Fdf.connect(asyncConnect);
            }
            return IsConnected();
        }

        public bool Disconnect(bool keepRegistration = false)
        {
            // A feed that was never created counts as disconnected, so this returns true without
            // creating one.
            if (_fdf == null)
            {
                return true;
            }
            _fdf.disconnect(keepRegistration);
            return !_fdf.is_connected();
        }

        public bool IsConnected()
        {
            return _fdf != null && _fdf.is_connected();
        }

        public bool WorkstationConnection()
        {
            // An already connected feed is not reconnected, and the workstation connect uses the
            // current user name.
            if (!IsConnected())
            {
                using (_timer.CreateSnapshotScopeGuard("Connecting to the workstation"))
                {
                    Fdf.workstation_connect(Environment.UserName);
                }
            }
            return IsConnected();
        }

        public bool Cancel(int tag)
        {
            // Nothing is cancelled for a missing feed or a tag of zero or less, and false is
            // returned.
            if (_fdf == null || tag <= 0)
            {
                return false;
            }
            _fdf.cancel(tag);
            return true;
        }

        public int Request(string key, bool snapshotOnly, string options, out bool isPending)
        {
            // Null options are sent as an empty string.
            return Fdf.request(RealTimeService, key, snapshotOnly, options ?? string.Empty, out isPending);
        }

        public bool LoadFieldMap()
        {
            try
            {
                Fdf.load_field_map(_fieldMapLocation);
                return true;
            }
            catch (Exception e)
            {
                // Any exception from loading is logged and reported as false.
                Log.Error("Could not load the real-time field map", e);
                return false;
            }
        }

        /// <summary>
        /// The feed delivers each message as it arrives, so the last one seen is already flushed.
        /// </summary>
        public Task<IRT_Message> FlushMessages()
        {
            lock (_lastMessageLock)
            {
                // This is null until the first message arrives.
                return Tasks.FromResult(_lastMessage);
            }
        }

        public void Dispose()
        {
            if (_isDisposed)
            {
                return;
            }
            // Only a feed that was created is detached and disconnected.
            if (_fdf != null)
            {
                _fdf.OnMessage -= OnFdfMessage;
                Disconnect();
            }
            _isDisposed = true;
        }
    }
}

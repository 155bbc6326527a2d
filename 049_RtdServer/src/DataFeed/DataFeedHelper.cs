/*
 * Wraps the interop datafeed in two layers. DataFeedHelper keeps a two-way map between the integer
 * tags returned by the feed and subscription objects, routes incoming messages by tag, and turns
 * control messages into a connection status. AsyncWrapperOnDfHelper builds that helper on a
 * dedicated STA thread running a WPF dispatcher and queues subscribe and unsubscribe work onto it.
 * The wrapper's constructor blocks until the background construction finishes and rethrows a
 * failure as InvalidOperationException. Status changes are raised through ConnectionStatusChanged
 * only when the value actually differs, and the wrapper forwards handler registration straight to
 * the inner helper.
 */
using System;
using System.Globalization;
using System.Threading;
using System.Windows.Threading;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using BelreVo.Interop.EvdaRex;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Performs all Datafeed calls on a background thread, and provides already-interpreted callbacks to the main
    ///   thread
    /// </summary>
    public class AsyncWrapperOnDfHelper : IDataFeedHelper
    {
        /// <summary>
        /// Cancelled first in Dispose, so subscribe and unsubscribe operations still queued on the
        /// dispatcher are aborted instead of running against a disposed helper.
        /// </summary>
        private readonly CancellationTokenSource _dfCancellationTokenSource = new CancellationTokenSource();
        /// <summary>
        /// Created on the background thread inside InstantiateDatafeedOnBkgdThread; every later use
        /// except Connect and event registration goes through the dispatcher.
        /// </summary>
        private DataFeedHelper _dataFeedHelper;

        /// <summary>
        /// Dispatcher of the background thread, captured on that thread; the constructor only
        /// returns normally after it has been assigned.
        /// </summary>
        private Dispatcher _dfThreadDispatcher;

        /// <summary>
        /// Joined in Dispose after the dispatcher is shut down, so disposal returns only once the
        /// thread has left Dispatcher.Run.
        /// </summary>
        private Thread _dfThread;

        public AsyncWrapperOnDfHelper()
        {
            // Throws InvalidOperationException if the helper could not be built on the background
            // thread, so no half-built wrapper is returned.
            InstantiateDatafeedOnBkgdThread();
        }

        /// <summary>
        /// Order matters: cancel pending queued work, dispose the helper synchronously on its own
        /// thread via Invoke, stop the dispatcher loop, wait for the thread to exit, and only then
        /// release the token source that the queued operations referenced.
        /// </summary>
        public void Dispose()
        {
            _dfCancellationTokenSource.Cancel();
            _dfThreadDispatcher.Invoke(() => _dataFeedHelper.Dispose());
            _dfThreadDispatcher.InvokeShutdown();
            _dfThread.Join();
            _dfCancellationTokenSource.Dispose();
        }

        /// <summary>
        /// The subscription is bound to this wrapper, so its Subscribe and Dispose calls are queued
        /// onto the background thread rather than reaching DataFeedHelper directly.
        /// </summary>
        public DataFeedSubscription CreateSubscription(string ticker, string service)
        {
            return new DataFeedSubscription(ticker, service, this);
        }

        /// <summary>
        /// Returns immediately; the request runs later on the background thread, and any failure
        /// there is only logged, so the caller sees no exception.
        /// </summary>
        public void Subscribe(DataFeedSubscription subscription)
        {
            _dfThreadDispatcher.InvokeAsync(() =>
            {
                try
                {
                    _dataFeedHelper.Subscribe(subscription);
                }
                catch (Exception ex)
                {
                    Log.Error(
                        string.Format(CultureInfo.InvariantCulture,
                            "Exception caught while subscribing to the ticker: {0} on the background thread",
                            subscription.Ticker), ex);
                }
            }, DispatcherPriority.Normal, _dfCancellationTokenSource.Token);
        }

        /// <summary>
        /// Also queued; an InvalidOperationException from DataFeedHelper for a subscription missing
        /// from its map ends up only in the log.
        /// </summary>
        public void Unsubscribe(DataFeedSubscription subscription)
        {
            _dfThreadDispatcher.InvokeAsync(() =>
            {
                try
                {
                    _dataFeedHelper.Unsubscribe(subscription);
                }
                catch (Exception ex)
                {
                    Log.Error(
                        string.Format(CultureInfo.InvariantCulture,
                            "Exception caught while unsubscribing the ticker: {0} on the background thread",
                            subscription.Ticker), ex);
                }
            }, DispatcherPriority.Normal, _dfCancellationTokenSource.Token);
        }

        /// <summary>
        /// Runs on the calling thread, unlike Subscribe and Unsubscribe, which are marshalled to
        /// the background thread.
        /// </summary>
        public void Connect()
        {
            _dataFeedHelper.Connect();
        }

        /// <summary>
        /// Handlers are attached to the inner helper, so they are invoked on whichever thread the
        /// helper changes Status on.
        /// </summary>
        public event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged
        {
            add { _dataFeedHelper.ConnectionStatusChanged += value; }
            remove { _dataFeedHelper.ConnectionStatusChanged -= value; }
        }

        private void InstantiateDatafeedOnBkgdThread()
        {
            // Signalled from the finally block so the waiting constructor is released whether
            // construction succeeded or threw.
            var initCompleteEvent = new AutoResetEvent(false);
            // Written on the background thread before the event is set and read only after WaitOne
            // returns, so the wait orders the write before the read.
            bool errorOnConstruction = false;
            _dfThread = new Thread(() =>
            {
                try
                {
                    _dfThreadDispatcher = Dispatcher.CurrentDispatcher;
                    // An unhandled exception in queued work is logged, the dispatcher is shut down
                    // and the exception marked handled, so it propagates no further and the thread
                    // leaves Dispatcher.Run.
                    _dfThreadDispatcher.UnhandledException += (sender, args) =>
                    {
                        Log.Error(
                            "Caught an unhandled exception on the datafeed callback thread",
                            args.Exception.GetBaseException());
                        _dfThreadDispatcher.InvokeShutdown();
                        args.Handled = true;
                    };

                    // Constructed here so the interop datafeed object and its event hookups are
                    // created on this STA thread.
                    _dataFeedHelper = new DataFeedHelper();
                }
                catch (Exception ex)
                {
                    errorOnConstruction = true;
                    Log.Error("Exception trying to instantiate a datafeed object on the background thread.", ex);
                }
                finally
                {
                    initCompleteEvent.Set();
                }
                // Processes queued operations until InvokeShutdown is called; it starts even after
                // a construction failure.
                Dispatcher.Run();
            })
            {Name = "Datafeed Callback Thread", IsBackground = true};
            // SetApartmentState must be called before Start; the background flag set above lets
            // the process exit without waiting for this thread.
            _dfThread.SetApartmentState(ApartmentState.STA);
            _dfThread.Start();

            // Block until the initialization happened on bkg thread and propagate the error to the client
            initCompleteEvent.WaitOne();
            // Propagates the background failure to the caller of the constructor.
            if (errorOnConstruction)
                throw new InvalidOperationException(
                    string.Format(CultureInfo.InvariantCulture, "The {0} object could not be properly constructed.",
                        nameof(DataFeedHelper)));
        }
    }

    /// <summary>
    ///   Wraps several methods of the BelreVo.Interop.FdsRt.FDF(3) class to add readability and functionality
    ///   like proper parsing of dataframes
    /// </summary>
    public class DataFeedHelper : IDataFeedHelper
    {
        private readonly IDataFeed _dataFeedInstance;

        /// <summary>
        /// Two-way map so OnMessage can find a subscription from the tag the feed sends, and
        /// Unsubscribe can find the tag for a subscription.
        /// </summary>
        private readonly BiDictionary<int /*DF Sub*/, DataFeedSubscription /*RTD Sub*/> _dfSubscriptionMap =
            new BiDictionary<int, DataFeedSubscription>();

        /// <summary>
        /// Backing field for Status; it is written only through the Status setter, which raises
        /// ConnectionStatusChanged.
        /// </summary>
        private Constants.ConnectionStatus _connectionStatus;

        public DataFeedHelper() : this(new DataFeed())
        {
        }

        /// <summary>
        /// Events are hooked in the constructor, so messages can arrive as soon as the datafeed
        /// produces them; Dispose unhooks them.
        /// </summary>
        public DataFeedHelper(IDataFeed datafeedInstance)
        {
            _dataFeedInstance = datafeedInstance;
            _dataFeedInstance.OnControl += OnControl;
            _dataFeedInstance.OnMessage += OnMessage;
        }

        /// <summary>
        /// Disconnects before unhooking events and disposing the feed, then clears the tag map and
        /// reports Inactive; an exception is logged and leaves the remaining steps undone.
        /// </summary>
        public void Dispose()
        {
            try
            {
                _dataFeedInstance.disconnect(false);
                _dataFeedInstance.OnControl -= OnControl;
                _dataFeedInstance.OnMessage -= OnMessage;
                _dataFeedInstance.Dispose();
                _dfSubscriptionMap.Clear();
                Status = Constants.ConnectionStatus.Inactive;
            }
            catch (Exception ex)
            {
                Log.Error(string.Format(CultureInfo.InvariantCulture, "Exception caught while disposing {0}",
                    nameof(DataFeedHelper)), ex);
            }
        }

        /// <summary>
        ///   Stores the current Datafeed Connection status
        /// </summary>
        public Constants.ConnectionStatus Status
        {
            get { return _connectionStatus; }
            private set
            {
                // Suppresses repeated notifications, e.g. CONNECTED followed by SERVICE_ENABLE
                // raises the event only once.
                if (_connectionStatus == value)
                    return;
                _connectionStatus = value;
                OnConnectionStatusChanged(new ConnectionStatusChangedEventArgs(_connectionStatus));
            }
        }

        /// <summary>
        ///   Event to notify subscribers about changes to the Datafeed Connection
        /// </summary>
        public event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged;

        /// <summary>
        /// The tag returned by request identifies this subscription in later OnMessage callbacks;
        /// the snapshot flag is not used.
        /// </summary>
        public void Subscribe(DataFeedSubscription subscription)
        {
            bool isSnapshot;
            int tag = _dataFeedInstance.request(subscription.Service, subscription.Ticker, false, string.Empty, out isSnapshot);

            _dfSubscriptionMap.Add(tag, subscription);
        }

        public void Unsubscribe(DataFeedSubscription subscription)
        {
            int tag;
            // An unknown subscription throws before any cancel is sent to the feed.
            if (!_dfSubscriptionMap.TryGetBySecond(subscription, out tag))
                throw new InvalidOperationException(
                          string.Format(CultureInfo.InvariantCulture,
                              "Subscription does not exist in the internal map of {0}. Internal map might be in a bad state.",
                              nameof(DataFeedHelper)));

            // The feed is told to cancel before the mapping is removed; if cancel throws, the
            // mapping stays.
            _dataFeedInstance.cancel(tag);
            _dfSubscriptionMap.Remove(tag);
        }

        public void Connect()
        {
            // Repeated Connect calls are ignored once an attempt has started or succeeded; a later
            // attempt is accepted only after Status returns to Inactive, which in this class only
            // Dispose does.
            if (Status != Constants.ConnectionStatus.Inactive)
                return; // Only accept Connect calls while the TopicIdToTopicMap is inactive
           // Set before connecting so listeners see NoResponseYet before any control message can
           // move the status to Connected or Disconnected.
           Status = Constants.ConnectionStatus.NoResponseYet;

            _dataFeedInstance.workstation_connect("belrevo1", Constants.WorkstationPasswd, true);
        }

        private void OnConnectionStatusChanged(ConnectionStatusChangedEventArgs args)
        {
            var handler = ConnectionStatusChanged;
            if (handler != null)
                handler(this, args);
        }

        /// <summary>
        /// Control keys are compared case-insensitively after upper-casing; aggregation and unknown
        /// keys only log and leave Status unchanged.
        /// </summary>
        private void OnControl(bool isConnected, IRT_Message msg)
        {
            try
            {
                switch (msg.key.ToUpperInvariant())
                {
                    case "AGGREGATION_ENABLE":
                    case "AGGREGATION_DISABLE":
                        // Log usage stats
                        Log.Usage(
                            "Fdslive",
                            new System.Collections.Generic.Dictionary<string, string>
                            {
                                {"APP", "Microsoft Excel"},
                                {"Action", msg.key}
                            });

                        Log.Warn(string.Format(CultureInfo.InvariantCulture,
                                     "Received AGGREGATION control message from datafeed: {0}", msg.key));
                        break;
                    // Either key marks the connection as up.
                    case "CONNECTED":
                    case "SERVICE_ENABLE":
                        Status = Constants.ConnectionStatus.Connected;
                        break;
                    // Any of these three keys marks the connection as down and is logged with the
                    // key as the reason.
                    case "SERVICE_DISCONNECT":
                    case "DISCONNECTED":
                    case "SERVICE_DISABLE":
                        Status = Constants.ConnectionStatus.Disconnected;
                        Log.Warn(string.Format(CultureInfo.InvariantCulture,
                            "Disconnect status received from datafeed. Reason: {0}", msg.key));
                        break;
                    default:
                        Log.Warn(string.Format(CultureInfo.InvariantCulture,
                            "Received an unknown control message from datafeed - {0}. FDSLIVE will ignore this message.",
                            msg.key));
                        break;
                }
            }
            catch (Exception ex)
            {
                Log.Error("Exception caught while receiving a control message from Datafeed", ex);
            }
        }

        /// <summary>
        /// Routes a data message to the subscription registered under its tag; exceptions from that
        /// subscription's handlers are logged here instead of reaching the feed.
        /// </summary>
        private void OnMessage(int tag, IRT_Message message)
        {
            try
            {
                DataFeedSubscription subscription;
                if (_dfSubscriptionMap.TryGetByFirst(tag, out subscription))
                    subscription.ProcessMessage(message);
                else
                    Log.Error(
                        string.Format(CultureInfo.InvariantCulture,
                            "Subscription tag sent by datafeed does not exists in the internal map of {0}",
                            nameof(DataFeedHelper)));
            }
            catch (Exception ex)
            {
                Log.Error(
                    string.Format(CultureInfo.InvariantCulture, "Exception in OnMessage() callback for msg-key '{0}'",
                        message.key),
                    ex);
            }
        }

        /// <summary>
        /// The subscription calls back into this helper directly, so its Subscribe and Dispose run
        /// synchronously on the caller's thread.
        /// </summary>
        public DataFeedSubscription CreateSubscription(string ticker, string service)
        {
            return new DataFeedSubscription(ticker, service, this);
        }
    }
}

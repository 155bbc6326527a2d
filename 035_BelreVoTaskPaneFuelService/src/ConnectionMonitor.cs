/*
 * Watches the data-service connection by polling FdsApi.IsOnline every 2000 ms on a timer thread
 * while at least one handler is subscribed, and reports each change of state to subscribers
 * through MainThread.Post. Adding to the public event starts the timer on demand, and removing the
 * last handler stops it. The private ConnectionStatusChangedImpl holds the real handler list.
 * _lastConnectionState is seeded in the static constructor, read by AddEventHandlerAndFire and
 * updated by each poll that sees a change.
 */
using System;
using System.Threading;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.FuelService
{
    public class ConnectionStatusChangedEventArgs : EventArgs
    {
        public bool IsConnected { get; set; }
    }

    public static class ConnectionMonitor
    {
        public static event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChanged
        {
            add
            {
                ConnectionStatusChangedImpl += value;
                // Runs on every subscription, but StartPolling creates the timer only when none
                // exists.
                StartPolling();
            }
            remove
            {
                ConnectionStatusChangedImpl -= value;
                if (ConnectionStatusChangedImpl == null)
                {
                    StopPolling();
                }
            }
        }

        private static bool _lastConnectionState;
        private const int PollingInterval = 2000;

        static ConnectionMonitor()
        {
            // Seeds the last known state so that the first poll raises the event only on a real
            // change, not merely because polling began.
            _lastConnectionState = FdsApi.IsOnline();
            if (!MainThread.InitializeIfNotReady())
                FuelServiceLogger.Error("SynchronizationContext for ConnectionMonitor not initialized");
        }

        /// <summary>
        /// Adds the handler and fires it once with the current connection status, so that the initial connection status
        /// is provided without waiting for a connection status change.
        /// </summary>
        /// <param name="handler">ConnectionStatusChanged handler</param>
        public static void AddEventHandlerAndFire(EventHandler<ConnectionStatusChangedEventArgs> handler)
        {
            MainThread.Post(o =>
            {
                try
                {
                    // Reads _lastConnectionState when the posted call runs, not when it was
                    // queued. Handler exceptions are logged rather than propagated.
                    handler(null, new ConnectionStatusChangedEventArgs { IsConnected = _lastConnectionState });
                }
                catch (Exception error)
                {
                    FuelServiceLogger.Error(error);
                }
            }, null);

            // Subscribing here starts polling if this is the first handler.
            ConnectionStatusChanged += handler;
        }

        private static Timer PollingTimer { get; set; }

        private static event EventHandler<ConnectionStatusChangedEventArgs> ConnectionStatusChangedImpl;

        private static void StartPolling()
        {
            if (PollingTimer == null)
            {
                // A due time of 0 runs the first callback right away, then every PollingInterval
                // milliseconds.
                PollingTimer = new Timer(PollingTimerCallback, null, 0, PollingInterval);
            }
        }

        private static void StopPolling()
        {
            if (PollingTimer == null)
            {
                return;
            }

            // Halts further callbacks before disposing. Clearing the property lets a later
            // subscription create a fresh timer.
            PollingTimer.Change(Timeout.Infinite, Timeout.Infinite);
            PollingTimer.Dispose();
            PollingTimer = null;
        }

        private static void PollingTimerCallback(object state)
        {
            try
            {
                // Skips work for a tick that arrives when no handlers remain.
                if (ConnectionStatusChangedImpl == null)
                {
                    return;
                }

                bool isCurrentlyOnline = FdsApi.IsOnline();

                if (isCurrentlyOnline == _lastConnectionState)
                {
                    return;
                }

                // The state is updated before posting, so each change is reported once, however
                // late the handlers run.
                _lastConnectionState = isCurrentlyOnline;

                var args = new ConnectionStatusChangedEventArgs { IsConnected = isCurrentlyOnline };

                MainThread.Post(o =>
                {
                    try
                    {
                        // Uses the handler list current when the post runs, so handlers removed in
                        // the meantime are not called.
                        ConnectionStatusChangedImpl?.Invoke(null, args);
                    }
                    catch (Exception error)
                    {
                        FuelServiceLogger.Error(error);
                    }
                }, null);
            }
            catch (Exception error)
            {
                FuelServiceLogger.Error(error);
            }
        }
    }
}

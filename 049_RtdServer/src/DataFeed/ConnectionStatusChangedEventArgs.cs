/*
 * Carries the new datafeed connection status to ConnectionStatusChanged handlers; the value is set
 * once in the constructor.
 */
using System;

namespace RtdServer.DataFeed
{
    public class ConnectionStatusChangedEventArgs : EventArgs
    {
        public ConnectionStatusChangedEventArgs(Constants.ConnectionStatus status)
        {
            Status = status;
        }

        public Constants.ConnectionStatus Status { get; protected set; }
    }
}

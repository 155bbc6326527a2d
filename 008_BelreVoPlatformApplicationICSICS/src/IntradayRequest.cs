using log4net;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    /// <summary> Encapsulates a single request for a time series of bins. </summary>
    public sealed class IntradayRequest : IDisposable
    {
        /// <summary> If true, the request will be made in USD, otherwise the request will be treated as being in local currency. </summary>
        public readonly bool AllowCurrencyConversion;

        /// <summary> The instrument for which data is being requested. </summary>
        public readonly string Ticker;

        /// <summary> Target currency to used for requesting the data. </summary>
        public readonly string TargetCurrency;

        /// <summary> Interval length. </summary>
        public readonly IntradayFrequency Frequency;

        /// <summary> Fields to be included in the request. </summary>
        public readonly ISet<IntradayFieldInfo> Fields;

        /// <summary>
        /// The initial time stamp.  This is inclusive -- if start and end are the same, the interval
        /// will be one bin wide, namely including the point at the beginning of the interval.
        /// </summary>
        public readonly IntradayDateTime StartTime;

        /// <summary> The final time stamp.  This is inclusive on the right. </summary>
        public readonly IntradayDateTime EndTime;

        /// <summary> Indicates whether empty frequency bins should be filled in with NA. </summary>
        public readonly bool FillEmptyBins;

        /// <summary> The callback for the real-time data. If not specified, will not request real-time data. </summary>
        public readonly Action<RTResult> RealTimeCallBack;

        private readonly object _statusLock;

        /// <summary> The request status. </summary>
        internal IntradayRequestStatus Status
        {
            get
            {
                lock (_statusLock)
                {
                    return _status;
                }
            }
        }
        private IntradayRequestStatus _status;

        /// <summary> Event raised when the request is being cancelled. </summary>
        private event EventHandler<IntradayCancellationEventArgs> _cancel;
        internal event EventHandler<IntradayCancellationEventArgs> Cancel
        {
            add
            {
                lock (_statusLock)
                {
                    // A handler added after cancellation runs at once on the caller's thread
                    // instead of being stored.
                    if (_status == IntradayRequestStatus.Cancelled)
                    {
                        value(this, new IntradayCancellationEventArgs(this));
                    }
                    else
                    {
                        _cancel += value;
                    }
                }
            }
            remove
            {
                // Removal takes no lock, unlike add.
                _cancel -= value;
            }
        }

        /// <summary> Cancels this request.  If the request cannot be cancelled, nothing will happen. </summary>
        public void CancelRequest()
        {
            lock (_statusLock)
            {
                // Handlers run under the status lock before the status becomes Cancelled, so a
                // handler that reads Status on another thread blocks until this finishes.
                RaiseCancellationEvent();
                this._status = IntradayRequestStatus.Cancelled;
            }
        }

        /// <summary> Raise a cancellation event. </summary>
        private void RaiseCancellationEvent()
        {
            // Copied to a local so the null check and the call see the same delegate list.
            EventHandler<IntradayCancellationEventArgs> cancel = this._cancel;
            if (cancel != null)
            {
                IntradayCancellationEventArgs args = new IntradayCancellationEventArgs(this);
                cancel(this, args);
            }
        }

        /// <summary> Create a new <see cref="IntradayRequest"/>. </summary>
        /// <param name="ticker"> Instrument ticker. </param>
        /// <param name="targetCurrency"> Target currency (if any). </param>
        /// <param name="fields"> Requested fields. </param>
        /// <param name="st"> Start time. </param>
        /// <param name="et"> End time. </param>
        /// <param name="freq"> Frequency. </param>
        /// <param name="fillEmptyBins"> Whether or not to fill empty bins. </param>
        /// <param name="rtCallBack"> Real-time callback function. </param>
        /// <param name="allowCurrencyConversion"> Flag indicating whether currency conversion is convenient for this request. </param>
        public IntradayRequest(
            string ticker,
            string targetCurrency,
            ISet<IntradayFieldInfo> fields,
            IntradayDateTime st,
            IntradayDateTime et,
            IntradayFrequency freq,
            bool fillEmptyBins,
            Action<RTResult> rtCallBack = null,
            bool allowCurrencyConversion = true)
        {
            Contract.Requires(ticker != null);
            Contract.Requires(fields != null);
            // The end may not be the shared BeginningOfToday instance; this is a reference check.
            Contract.Requires(et != IntradayDateTime.BeginningOfToday);
            
            this.FillEmptyBins = fillEmptyBins;
            this.Ticker = ticker;
            this.TargetCurrency = targetCurrency;
            this.Frequency = freq;
            this.Fields = fields;
            this.StartTime = st;
            this.EndTime = et;
            this.RealTimeCallBack = rtCallBack;
            this.AllowCurrencyConversion = allowCurrencyConversion;
            this._status = IntradayRequestStatus.None;
            // The lock object is created here, so Status and Cancel must not be used during
            // construction.
            this._statusLock = new object();
        }

        internal bool NeedsTimeSalesRequest
        {
            get
            {
                // Only a start that is the shared Now instance skips the time-sales request.
                return !StartTime.IsNow;
            }
        }

        internal bool NeedsRealTimeRequest
        {
            get
            {
                return this.RealTimeCallBack != null;
            }
        }

        /// <summary> Standard <see cref="IDisposable"/> dispose. </summary>
        public void Dispose()
        {
            if (!_disposed)
            {
                // Dispose cancels only once; later calls do nothing.
                CancelRequest();
                _disposed = true;
            }
        }

        private bool _disposed;
    }
}

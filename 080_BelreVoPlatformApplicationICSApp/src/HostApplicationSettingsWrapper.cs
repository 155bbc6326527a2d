using System;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.ApplicationInterface;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// Wraps the host application settings
    /// </summary>
    internal sealed class HostApplicationSettingsWrapper : IHostApplicationSettings
    {
        private readonly HostApplicationSettings _hostApplication;

        private bool _isDisposed;

        /// <summary>
        /// Initializes a new instance of the <see cref="HostApplicationSettingsWrapper"/> class.
        /// </summary>
        /// <param name="hostApplication">The host application.</param>
        public HostApplicationSettingsWrapper(HostApplicationSettings hostApplication)
        {
            // Contract.Requires is only checked when the Code Contracts rewriter is enabled for
            // this build; otherwise a null host fails on the next line with a
            // NullReferenceException.
            Contract.Requires(hostApplication != null);

            _hostApplication = hostApplication;
            // Subscribing keeps this wrapper reachable from the host settings object, so Dispose
            // must be called to detach it when the wrapper is no longer needed.
            _hostApplication.PropertyChanged += EventWrapper;
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or
        /// resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // Repeated Dispose calls are harmless because the flag stops a second unsubscribe; the
            // getters are not guarded and still read through after disposal.
            if (_isDisposed) return;
            _isDisposed = true;

            _hostApplication.PropertyChanged -= EventWrapper;
        }

        /// <summary>
        /// Called when a property changes.
        /// </summary>
        /// <param name="sender">The object that invoked the event</param>
        /// <param name="args">The <see cref="System.ComponentModel.PropertyChangedEventArgs"/> instance containing the event data.</param>
        private void EventWrapper(object sender, PropertyChangedEventArgs args)
        {
            // Copying the delegate to a local means a subscriber removed on another thread between
            // the null check and the call cannot cause a NullReferenceException.
            var handler = PropertyChanged;
            // The original sender is passed on unchanged, so listeners see the host settings
            // object as the sender rather than this wrapper.
            if (handler != null)
                handler(sender, args);
        }

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Gets the time zone which should be displayed to the user
        /// The local time zone can be optionally overridden by the user in Terminal options
        /// </summary>
        public TimeZoneInfo TimeZone
        {
            get { return _hostApplication.TimeZone; }
        }

        /// <summary>
        /// True if times should be displayed in the local time zone
        /// rather than a custom time zone
        /// </summary>
        public bool UsingLocalTimeZone
        {
            get { return _hostApplication.UsingLocalTimeZone; }
        }

        /// <summary>
        /// Gets the unit in which British currency values are displayed.
        /// </summary>
        public BritishCurrencyUnit BritishCurrencyUnit
        {
            get { return _hostApplication.BritishCurrencyUnit; }
        }

        /// <summary>
        /// Gets the home exchange, such as XNAS.
        /// </summary>
        /// <value>
        /// The home exchange.
        /// </value>
        public string HomeExchange
        {
            get { return _hostApplication.HomeExchange; }
        }

        /// <summary>
        /// Gets the format info for user specified date formats.
        /// </summary>
        /// <value>
        /// The format info for user specified date formats.
        /// </value>
        public DateFormatInfo DateFormat
        {
            get
            {
                // A new DateFormatInfo is built on every read when the host supplies a format, so
                // callers should cache the result rather than read it in a loop; a null host
                // format falls back to the shared default.
                return _hostApplication.DateFormat == null
                ? DateFormatInfo.Default
                : new DateFormatInfo(_hostApplication.DateFormat);
            }
        }

        /// <summary>
        /// Gets the up color (this color should come from the stylesheet settings)
        /// </summary>
        public Color UpColor
        {
            get { return _hostApplication.UpColor; }
        }

        /// <summary>
        /// Gets the down color.
        /// </summary>
        public Color DownColor
        {
            get { return _hostApplication.DownColor; }
        }

        /// <summary>
        /// Gets the color to flash positive changes display.
        /// </summary>
        public Color FlashUptickColor
        {
            get { return _hostApplication.FlashUptickColor; }
        }

        /// <summary>
        /// Gets the color to flash negative change displays.
        /// </summary>
        public Color FlashDowntickColor
        {
            get { return _hostApplication.FlashDowntickColor; }
        }

        /// <summary>
        /// Gets a value indicating whether [is type ahead primary only].
        /// </summary>
        public bool IsTypeAheadPrimaryOnly
        {
            get { return _hostApplication.TypeAheadPrimaryOnly; }
        }
    }
}

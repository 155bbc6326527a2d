using System;
using System.Windows.Media;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public interface IHostSettingsService
    {
        /// <summary>
        /// Gets the TimeZone from the host.
        /// </summary>
        TimeZoneInfo TimeZone { get; }

        /// <summary>
        /// Gets the BritishCurrencyUnit from the host.
        /// </summary>
        BritishCurrencyUnit BritishCurrencyUnit { get; }

        /// <summary>
        /// The host's home exchange, used as the default locale for symbols.
        /// </summary>
        string HomeExchange { get; }

        DateFormatInfo DateFormat { get; }

        Color UpColor { get; }

        Color DownColor { get; }

        /// <summary>
        /// The only colour with a setter, so it can be overridden from the model side.
        /// </summary>
        Color NeutralColor { get; set; }

        Color FlashUptickColor { get; }

        Color FlashDowntickColor { get; }

        /// <summary>
        /// Gets the type ahead primary only setting - HG_FA-2273
        /// </summary>
        bool IsTypeAheadPrimaryOnly { get; }

        /// <summary>
        /// Adds the given callback to the list of registered listeners.
        /// </summary>
        /// <param name="propertyName">Name of the property to listen for change notifications.</param>
        /// <param name="callback">The method to call when the value of the property changes.</param>
        /// <param name="callbackOn">The thread to call the callback on.</param>
        void Subscribe(string propertyName, System.ComponentModel.PropertyChangedEventHandler callback, ThreadType callbackOn);

        /// <summary>
        /// Removes the given callback from the list of registered listeners.
        /// </summary>
        /// <param name="propertyName">Name of the property to listen for change notifications.</param>
        /// <param name="callback">The registered callback whose registration will be removed.</param>
        /// <param name="callbackOn">The thread when the callback is registered to be called on.</param>
        void Unsubscribe(string propertyName, System.ComponentModel.PropertyChangedEventHandler callback, ThreadType callbackOn);
    }
}

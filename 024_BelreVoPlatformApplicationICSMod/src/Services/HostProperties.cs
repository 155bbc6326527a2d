using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.ComponentModel;


namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// Contains a list of properties that can be linked to the application host that ICS runs with.
    /// </summary>
    public static class HostProperties
    {
        /// <summary>
        /// Time zone used to process time and timezone sensitive widgets with.
        /// </summary>
        public const string TimeZone = "TimeZone";

        /// <summary>
        /// Displays all prices and variables in GBR pence for instruments whose currencies are traded in British pounds sterling.
        /// </summary>
        public const string BritishCurrencyUnit = "BritishCurrencyUnit";

        /// <summary>
        /// Home exchange for widget calculations. Home exchange is where a company is headquartered.
        /// </summary>
        public const string HomeExchange = "HomeExchange";

        /// <summary>
        /// Format for displaying dates inside ICS widgets.
        /// </summary>
        public const string DateFormat = "DateFormat";

        /// <summary>
        /// Color for displaying prices in ICS.
        /// </summary>
        public const string UpColor = "UpColor";

        /// <summary>
        /// Color for displaying prices in ICS
        /// </summary>
        public const string DownColor = "DownColor";

        /// <summary>
        /// Color for displaying prices in ICS
        /// </summary>
        public const string NeutralColor = "NeutralColor";

        /// <summary>
        /// Color for displaying flashing uptick prices in ICS
        /// </summary>
        public const string FlashUptickColor = "FlashUptickColor";

        /// <summary>
        /// Color for displaying flashing downtick prices in ICS
        /// </summary>
        public const string FlashDowntickColor = "FlashDowntickColor";

        /// <summary>
        /// When using typeahead, Symbology Update automatically detects the exchange in which you are trying to trade and filters the current result to show results from that exchange.
        /// </summary>
        public const string TypeAheadPrimaryOnly = "TypeAheadPrimaryOnly"; 

        /// <summary>
        /// Gets a collection of all available host properties.
        /// </summary>
        public static IEnumerable<string> AllHostProperties => new[]
        {
            TimeZone,
            BritishCurrencyUnit,
            HomeExchange,
            DateFormat,
            UpColor,
            DownColor,
            NeutralColor,
            FlashUptickColor,
            FlashDowntickColor,
            TypeAheadPrimaryOnly
        };

        /// <summary>
        /// Subscribes to all available host properties.
        /// </summary>
        /// <param name="service"> The host property service to subscribe to. </param>
        /// <param name="callback"> The callback to be triggered. </param>
        /// <param name="callbackOn"> The thread in which to trigger the callback. </param>
        public static void SubscribeToAll(
            this IHostSettingsService service,
            PropertyChangedEventHandler callback,
            ThreadType callbackOn)
        {
            // Subscribes the same callback to every property, so the handler must tell them apart
            // by the property name in the event.
            Contract.Requires(service != null);
            Contract.Requires(callback != null);
            // Any constant added above must also be listed in AllHostProperties, or it will not be
            // subscribed.
            foreach (var property in AllHostProperties)
            {
                service.Subscribe(property, callback, callbackOn);
            }
        }
    }
}

/*
 * Caches host application settings and passes their changes on to subscribers. The constructor
 * copies each setting once and hooks the settings object's PropertyChanged. On each change the
 * matching cached field is refreshed. Every handler subscribed to that property name is then
 * queued through the coordinator on the model or UI thread it chose. The public properties read
 * only the cache, so a new value is visible only after its change event arrives.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services {
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using System.Windows.Media;
    using Core;
    using BelreVo.Platform.ApplicationInterface;
    using Model;
    using Model.Services;

    public sealed class HostSettingsService : IHostSettingsService
    {
        private readonly ICoordinator _coordinator;
        /// <summary>
        /// Two registries, one per thread affinity, map a property name to its handlers. HashSet
        /// means subscribing the same delegate twice under one name keeps a single entry, so it is
        /// notified once.
        /// </summary>
        private readonly IDictionary<string, ISet<PropertyChangedEventHandler>> _modelSubscribers = new Dictionary<string, ISet<PropertyChangedEventHandler>>();
        private readonly IDictionary<string, ISet<PropertyChangedEventHandler>> _uiSubscribers = new Dictionary<string, ISet<PropertyChangedEventHandler>>();

        private readonly IHostApplicationSettings _appSettings;

        // cached values from appSettings that will be used to populate HostSettingsService data
        private TimeZoneInfo _timeZone;
        private BritishCurrencyUnit _britishCurrencyUnit;
        private string _homeExchange;
        private DateFormatInfo _dateFormat;
        private Color _upColor;
        private Color _downColor;
        private Color _neutralColor;
        private Color _flashUptickColor;
        private Color _flashDowntickColor;
        private bool _isTypeAheadPrimaryOnly;

        public HostSettingsService(IHostApplicationSettings appSettings, ICoordinator coord)
        {
            // A null appSettings throws at once. coord is checked only by a code contract, which
            // may not be enforced at run time.
            if (appSettings == null)
                throw new ArgumentNullException("appSettings");
            Contract.Requires(coord != null);

            _coordinator = coord;
            _appSettings = appSettings;

            // A null time zone falls back to the machine's local zone. The change handler applies
            // the same fallback, so TimeZone is not null as long as TimeZoneInfo.Local is not
            // null.
            _timeZone = _appSettings.TimeZone ?? TimeZoneInfo.Local;
            _britishCurrencyUnit = _appSettings.BritishCurrencyUnit;
            _homeExchange = _appSettings.HomeExchange;
            _dateFormat = _appSettings.DateFormat;
            _upColor = _appSettings.UpColor;
            _downColor = _appSettings.DownColor;
            _flashUptickColor = _appSettings.FlashUptickColor;
            _flashDowntickColor = _appSettings.FlashDowntickColor;
            _isTypeAheadPrimaryOnly = _appSettings.IsTypeAheadPrimaryOnly;

            _appSettings.PropertyChanged += OnHostSettingsPropertyChanged;
        }

        public void Subscribe(string propertyName, PropertyChangedEventHandler callback, ThreadType callbackOn)
        {
            Contract.Requires(propertyName != null);

            // Any affinity other than UI selects the model registry.
            var subscribers = GetSubscribersByAffinity(callbackOn);

            ISet<PropertyChangedEventHandler> set = null;
            // A handler set is created when a property name is first subscribed under this
            // affinity.
            if (!subscribers.TryGetValue(propertyName, out set))
            {
                set = new HashSet<PropertyChangedEventHandler>();
                subscribers[propertyName] = set;
            }
            set.Add(callback);
        }

        public void Unsubscribe(string propertyName, PropertyChangedEventHandler callback, ThreadType callbackOn)
        {
            Contract.Requires(propertyName != null);

            var subscribers = GetSubscribersByAffinity(callbackOn);

            // Unsubscribing a name that was never subscribed under this affinity throws
            // KeyNotFoundException. Removing a handler that is not in an existing set does
            // nothing. Sets that become empty stay in the registry.
            if (!subscribers.ContainsKey(propertyName))
                throw new KeyNotFoundException("property: " + propertyName);

            subscribers[propertyName].Remove(callback);
        }

        private IDictionary<string, ISet<PropertyChangedEventHandler>> GetSubscribersByAffinity(ThreadType affinity)
        {
            switch (affinity)
            {
                case ThreadType.UI:
                    return _uiSubscribers;
                default:
                    return _modelSubscribers;
            }
        }

        /// <summary>
        /// Event names with no matching case still reach the notification step below. This lets
        /// subscribers to any name be told of its change, even when no field is refreshed.
        /// </summary>
        private void OnHostSettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Refresh the cached value upon property change
            switch (e.PropertyName)
            {
                case ("TimeZone"):
                    var timeZone = _appSettings.TimeZone ?? TimeZoneInfo.Local;
                    _timeZone = timeZone;
                    break;
                case ("BritishCurrencyUnit"):
                    var britishCurrencyUnit = _appSettings.BritishCurrencyUnit;
                    _britishCurrencyUnit = britishCurrencyUnit;
                    break;
                case ("HomeExchange"):
                    var homeExchange = _appSettings.HomeExchange;
                    _homeExchange = homeExchange;
                    break;
                case ("DateFormat"):
                    _dateFormat = _appSettings.DateFormat;
                    break;
                case ("UpColor"):
                    _upColor = _appSettings.UpColor;
                    break;
                case ("DownColor"):
                    _downColor = _appSettings.DownColor;
                    break;
                case ("FlashDowntickColor"):
                    _flashDowntickColor = _appSettings.FlashDowntickColor;
                    break;
                case ("FlashUptickColor"):
                    _flashUptickColor = _appSettings.FlashUptickColor;
                    break;
                case ("TypeAheadPrimaryOnly"):
                    _isTypeAheadPrimaryOnly = _appSettings.IsTypeAheadPrimaryOnly;
                    break;
            }

            // notify subscribers upon property change
            foreach (var threadType in typeof(ThreadType).EnumAsEnumerable<ThreadType>())
            {
                // Every ThreadType value is visited. Types other than UI look up the model
                // registry. For each match, the handlers are copied into a list of actions with
                // ToList, so subscribing or unsubscribing later does not change a batch that is
                // already built.
                ISet<PropertyChangedEventHandler> handlers;
                if (GetSubscribersByAffinity(threadType).TryGetValue(e.PropertyName, out handlers))
                {
                    // All handlers in one batch share a single args object. The sender they see is
                    // this service, not the settings object.
                    var args = new PropertyChangedEventArgs(e.PropertyName);
                    var notifyList = handlers.Select(handler => (Action)(() => handler(this, args))).ToList();
                    Schedule(notifyList, threadType);
                }
            }
        }

        /// <summary>
        /// Each action is queued on its own. Thread types other than Model and UI match no case
        /// here, so nothing is scheduled for them. Model-registry handlers still run once, through
        /// the Model pass.
        /// </summary>
        private void Schedule(List<Action> notifyList, ThreadType scheduleOn)
        {
            switch (scheduleOn)
            {
                case ThreadType.Model:
                    foreach (var notify in notifyList)
                    {
                        _coordinator.ScheduleOnModel(notify);
                    }
                    break;
                case ThreadType.UI:
                    foreach (var notify in notifyList)
                    {
                        _coordinator.ScheduleOnUI(notify);
                    }
                    break;
            }
        }

        /// <summary>
        /// These getters never read appSettings directly. They return whatever the constructor or
        /// the last change event cached.
        /// </summary>
        public TimeZoneInfo TimeZone { get { return _timeZone; } }
        public BritishCurrencyUnit BritishCurrencyUnit { get { return _britishCurrencyUnit; } }
        public string HomeExchange { get { return _homeExchange; } }
        public DateFormatInfo DateFormat { get { return _dateFormat; } }
        public Color UpColor { get { return _upColor; } }
        public Color DownColor { get { return _downColor; } }
        /// <summary>
        /// This is the only value not copied from the settings object. It starts as the default
        /// Color and changes only through this setter.
        /// </summary>
        public Color NeutralColor
        {
            get { return _neutralColor; }
            set { _neutralColor = value; }
        }
        public Color FlashUptickColor { get { return _flashUptickColor; } }
        public Color FlashDowntickColor { get { return _flashDowntickColor; } }
        public bool IsTypeAheadPrimaryOnly { get { return _isTypeAheadPrimaryOnly; } }
    }
}

/*
 * Demo page that exposes a view model over the host application's settings so its markup can bind
 * to them. The view model starts with no settings and answers each property with a fixed fallback.
 * When the page's Loaded event finds the hosting component application, it attaches that
 * application's settings. Attaching raises change notifications for all eleven exposed properties,
 * so bindings made earlier re-read the real values. After that, every change the settings object
 * reports is forwarded under the same property name.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.ComponentModel;

using BelreVo.Platform.ApplicationInterface;

namespace HDA.Demos
{
    public partial class HostApplicationSettingsDemo : Page
    {
        /// <summary>
        /// Assigned only in the constructor, so bindings to HostApplicationSettings see one
        /// instance for the page's lifetime.
        /// </summary>
        HostApplicationSettingsViewModel _settingsViewModel;

        public HostApplicationSettingsDemo()
        {
            _settingsViewModel = new HostApplicationSettingsViewModel();
            // Attaching waits for Loaded instead of happening here, so until then the view model
            // serves its fallback values.
            this.Loaded += HostApplicationSettingsDemo_Loaded;
            InitializeComponent();
        }

        void HostApplicationSettingsDemo_Loaded(object sender, RoutedEventArgs e)
        {
            WpfComponentApplication app = WpfComponentApplication.GetApplication(this);

            // When no application is found, the view model stays unattached and keeps returning
            // fallbacks.
            if(app != null)
                _settingsViewModel.AttachHostApplicationSettings(app.HostApplicationSettings);
        }

        public HostApplicationSettingsViewModel HostApplicationSettings
        {
            get
            {
                return _settingsViewModel;
            }
        }
    }

    public class HostApplicationSettingsViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Null until AttachHostApplicationSettings runs; every getter below checks it and returns
        /// a fallback while it is null.
        /// </summary>
        HostApplicationSettings _settings;

        #region v8 Settings
        public HostApplicationSettingsViewModel()
        {

        }

        /// <summary>
        /// Before attachment this returns the machine's local zone, while UsingLocalTimeZone
        /// reports false in that same state.
        /// </summary>
        public TimeZoneInfo TimeZone
        {
            get
            {
                if(_settings != null)
                    return _settings.TimeZone;

                return TimeZoneInfo.Local;
            }
        }

        public bool UsingLocalTimeZone
        {
            get
            {
                if (_settings == null)   return false;

                return _settings.UsingLocalTimeZone;
            }
        }

        public string HomeExchange
        {
            get
            {
                if (_settings == null)   return "";

                return _settings.HomeExchange;
            }
        }

        public bool UsingExchangeTime
        {
            get
            {
                if (_settings == null)   return false;

                return _settings.UsingExchangeTime;
            }
        }

        /// <summary>
        /// The unattached fallback is opaque pure red: FromRgb(255, 0, 0) gives alpha 255.
        /// DownColor and both flash colors use the same value.
        /// </summary>
        public System.Windows.Media.Color UpColor
        {
            get
            {
                if (_settings == null)   return System.Windows.Media.Color.FromRgb(255, 0, 0);

                return _settings.UpColor;
            }
        }

        public System.Windows.Media.Color DownColor
        {
            get
            {
                if (_settings == null)   return System.Windows.Media.Color.FromRgb(255, 0, 0);

                return _settings.DownColor;
            }
        }

        public System.Windows.Media.Color FlashDowntickColor
        {
            get
            {
                if (_settings == null) return System.Windows.Media.Color.FromRgb(255, 0, 0);

                return _settings.FlashDowntickColor;
            }
        }

        public System.Windows.Media.Color FlashUptickColor
        {
            get
            {
                if (_settings == null) return System.Windows.Media.Color.FromRgb(255, 0, 0);

                return _settings.FlashUptickColor;
            }
        }

        public BritishCurrencyUnit BritishCurrencyUnit
        {
            get
            {
                if (_settings != null)   return _settings.BritishCurrencyUnit;

                return BritishCurrencyUnit.Pence;
            }
        }

        public bool TypeAheadPrimaryOnly
        {
            get
            {
                if(_settings == null)
                    return false;

                return _settings.TypeAheadPrimaryOnly;
            }
        }

        /// <summary>
        /// Unlike the other getters, the fallback here is null, so anything bound to DateFormat
        /// must cope with a missing value before attachment.
        /// </summary>
        public HostDateFormatInfo DateFormat
        {
            get
            {
                if (_settings != null)   return _settings.DateFormat;

                return null;
            }
        }

        #endregion v8 Settings

        #region INotifyPropertyChanged Members
        /// <summary>
        /// Copies the delegate to a local first, so a handler removed between the null check and
        /// the call cannot cause a null invocation.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            PropertyChangedEventHandler handler = PropertyChanged;

            if(handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }
        #endregion INotifyPropertyChanged Members

        /// <summary>
        /// Settings must be non-null, because the subscription at the end dereferences it. The
        /// field is set before the notifications go out, so handlers that re-read the properties
        /// see attached values. Each string in the list must match a property name exactly, or that
        /// binding will not refresh.
        /// </summary>
        public void AttachHostApplicationSettings(HostApplicationSettings settings)
        {
            _settings = settings;
            foreach(string prop in new string[] 
                                { "TimeZone", "UsingLocalTimeZone",
                                  "HomeExchange", "UsingExchangeTime",
                                  "UpColor", "DownColor", "FlashDowntickColor",
                                  "FlashUptickColor", "BritishCurrencyUnit",
                                  "TypeAheadPrimaryOnly", "DateFormat" })
                OnPropertyChanged(prop);

            // Subscribed after the initial burst of notifications, so later changes are relayed
            // one name at a time.
            _settings.PropertyChanged += _settings_PropertyChanged;
        }

        /// <summary>
        /// Re-raises the event with this view model as sender. This works because each property
        /// here has the same name as the settings property it wraps.
        /// </summary>
        void _settings_PropertyChanged(Object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged(e.PropertyName);
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}

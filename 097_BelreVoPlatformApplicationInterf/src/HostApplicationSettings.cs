using System;
using System.ComponentModel;
using System.Drawing;
using BelreVo.Interop.MelsaTor;
using Microsoft.Win32;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// This is the managed form of the tracked settings for a ComponentApplication subclass. See API Notes.
    /// You gain access through the HostApplicationSettings property on the ComponentApplication instance
    /// </summary>
    public class HostApplicationSettings : INotifyPropertyChanged, IDisposable
    {
        TimeZoneInfo _TimeZone;
        String _HomeExchange = String.Empty;
        Boolean _UseLocalTimeZone;
        BritishCurrencyUnit _BritishCurrencyUnit;
        Boolean _UseExchangeTime;
        //Don't ask why this variable is necessary. For some reason,
        //TimeZoneInfo.ClearCachedData CRASHES the plugin host if the
        //system timezone hasn't been cached, even though TimeZoneInfo.Local
        //appears to be compiled to always cache local TZ immediately.
        Boolean _NeedTZCacheClear;

        //A reference to this event handler, because -= is broken in .NET
        //for static events.
        EventHandler _TimeChangedHandler;

        System.Windows.Media.Color _UpColor;
        System.Windows.Media.Color _DownColor;
        System.Windows.Media.Color _FlashUptickColor;
        System.Windows.Media.Color _FlashDowntickColor;

        bool _TypeAheadPrimaryOnly;
        HostDateFormatInfo _DateFormat;


        public event PropertyChangedEventHandler PropertyChanged;

        internal HostApplicationSettings()
        {
            _TimeChangedHandler = new EventHandler(OnSystemTimeChanged);
            SystemEvents.TimeChanged += _TimeChangedHandler;
        }

        public void Dispose()
        {
            // The handler must be removed, because SystemEvents is static and otherwise keeps this
            // instance alive.
            SystemEvents.TimeChanged -= _TimeChangedHandler;
        }

        /// <summary>
        /// This is the timezone that the host UI expects returned values to be in.
        /// </summary>
        public TimeZoneInfo TimeZone
        {
            get
            {
                // When local time is in use, TimeZone reflects TimeZoneInfo.Local live and ignores
                // the stored zone.
                if(UsingLocalTimeZone)
                {
                    return TimeZoneInfo.Local;
                }
                else
                {
                    return _TimeZone;
                }
            }
            internal set
            {
                // The zone is stored before local mode is switched off, so listeners to
                // UsingLocalTimeZone read the new zone.
                _TimeZone = value;
                //Set UsingLocalTimeZone to false and raise PropertyChanged
                UsingLocalTimeZone = false;
                OnPropertyChanged("TimeZone");
            }
        }

        public bool UsingLocalTimeZone
        {
            get { return _UseLocalTimeZone; }
            internal set
            {
                if (value != UsingLocalTimeZone)
                {
                    _UseLocalTimeZone = value;
                    OnPropertyChanged("UsingLocalTimeZone");
                    if (value)
                    {
                        // The cache is cleared only if a system time change came in while an
                        // explicit zone was in use.
                        if (_NeedTZCacheClear)
                        {
                            TimeZoneInfo.ClearCachedData();
                            _NeedTZCacheClear = false;
                        }
                        // Switching to local time changes the effective TimeZone, so that change
                        // is announced too.
                        OnPropertyChanged("TimeZone");
                    }
                }//Else do nothing if nothing changed
            }
        }

        public BritishCurrencyUnit BritishCurrencyUnit
        {
            get { return _BritishCurrencyUnit; }
            internal set 
            {
                _BritishCurrencyUnit = value;
                OnPropertyChanged("BritishCurrencyUnit");
            }
        }

        public string HomeExchange
        {
            get { return _HomeExchange; }
            internal set
            {
                _HomeExchange = value;
                OnPropertyChanged("HomeExchange");
            }
        }

        public bool UsingExchangeTime
        {
            get { return _UseExchangeTime; }
            internal set
            {
                _UseExchangeTime = value;
                OnPropertyChanged("UsingExchangeTime");
            }
        }

        public System.Windows.Media.Color UpColor
        {
            get { return _UpColor; }
            internal set
            {
                // Colours, type-ahead and date format raise events only when the value changes.
                // The currency, exchange and exchange-time setters always raise them.
                if (value != _UpColor)
                {
                    _UpColor = value;
                    OnPropertyChanged("UpColor");
                }
            }
        }
        
        public System.Windows.Media.Color DownColor
        {
            get { return _DownColor; }
            internal set
            {
                if (value != _DownColor)
                {
                    _DownColor = value;
                    OnPropertyChanged("DownColor");
                }
            }
        }

        public System.Windows.Media.Color FlashUptickColor
        {
            get { return _FlashUptickColor; }
            internal set
            {
                if (value != _FlashUptickColor)
                {
                    _FlashUptickColor = value;
                    OnPropertyChanged("FlashUptickColor");
                }
            }
        }

        public System.Windows.Media.Color FlashDowntickColor
        {
            get { return _FlashDowntickColor; }
            internal set
            {
                if (value != _FlashDowntickColor)
                {
                    _FlashDowntickColor = value;
                    OnPropertyChanged("FlashDowntickColor");
                }
            }
        }

        public bool TypeAheadPrimaryOnly
        {
            get { return _TypeAheadPrimaryOnly; }
            internal set
            {
                if (value != _TypeAheadPrimaryOnly)
                {
                    _TypeAheadPrimaryOnly = value;
                    OnPropertyChanged("TypeAheadPrimaryOnly");
                }
            }
        }

        public HostDateFormatInfo DateFormat
        {
            get { return _DateFormat; }
            internal set
            {
                // This uses the overloaded != operator, so an equal format built as a new instance
                // raises no event.
                if (value != _DateFormat)
                {
                    _DateFormat = value;
                    OnPropertyChanged("DateFormat");
                }
            }
        }

        internal void SetTimeZoneFromId(string timeZoneName)
        {
            // An unknown, corrupt or inaccessible zone id falls back to the local zone, stored
            // explicitly. The null id is not among the caught exceptions.
            TimeZoneInfo newTZ = TimeZoneInfo.Local;
            try
            {
                newTZ = TimeZoneInfo.FindSystemTimeZoneById(timeZoneName);
            }
            catch (TimeZoneNotFoundException)
            {
                //The Win TZ ID was not recognized. Use local time explicitly.
            }
            catch (InvalidTimeZoneException)
            {
                //The system registry entry for the TZ is corrupted. Use local time explicitely.
            }
            catch (System.Security.SecurityException)
            {
            }

            //We set the timezone this way so as not to raise the UsingLocalTimeZone event twice,
            //which we'd do if we called UsingLocalTimeZone = false before setting the property.
            this.TimeZone = newTZ;
        }

        internal enum ColorProperty
        {
            Up, Down, FlashUptick, FlashDowntick
        }

        internal void SetColorPropertyFromWin32(ColorProperty property, int winColor)
        {
            // The Win32 colour is converted to RGB and alpha is dropped. FromRgb makes the result
            // fully opaque.
            Color transColor = ColorTranslator.FromWin32(winColor);
            System.Windows.Media.Color newColor = System.Windows.Media.Color.FromRgb((byte)transColor.R, (byte)transColor.G, (byte)transColor.B);

            // An unknown ColorProperty value is ignored.
            switch (property)
            {
                case ColorProperty.Up:
                    this.UpColor = newColor;
                    break;
                case ColorProperty.Down:
                    this.DownColor = newColor;
                    break;
                case ColorProperty.FlashUptick:
                    this.FlashUptickColor = newColor;
                    break;
                case ColorProperty.FlashDowntick:
                    this.FlashDowntickColor = newColor;
                    break;
            }
        }

        protected void OnPropertyChanged(string name)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(name));
            }
        }

        private void OnSystemTimeChanged(object sender, EventArgs e)
        {
            //We need to flush the timezone's cache mechanisms to ensure we are notified of timezone changes.
            if (UsingLocalTimeZone)
            {
                //PropertyChanged isn't triggered unless the value actually changes after a cache clear.
                var previousTZ = this.TimeZone;
                // The cache must be cleared before TimeZone is read again, or the stale local zone
                // is returned.
                TimeZoneInfo.ClearCachedData();
                if (!this.TimeZone.Equals(previousTZ))
                {
                    OnPropertyChanged("TimeZone");
                }
            }
            else
            {
                // In explicit-zone mode the clear is deferred until local time is next turned on.
                _NeedTZCacheClear = true;
            }
        }
    }
}

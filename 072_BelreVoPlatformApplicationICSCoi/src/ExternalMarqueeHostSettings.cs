namespace BelreVo.Platform.Application.ICS.Coi
{
    #region Using Directives

    using System;
    using System.Diagnostics.Contracts;
    using System.Windows.Media;
    using BelreVo.Interop.BelreVoApp;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.ApplicationInterface;
    using IBelreVoAppInternal = BelreVo.Interop.BelreVoApp.IBelreVoAppInternal;

    #endregion

    /// <summary>
    /// Class containing user settings from the host
    /// </summary>
    internal class ExternalMarqueeHostSettings : ObservableBase, IHostApplicationSettings
    {
        #region Fields

        private BritishCurrencyUnit _britishCurrencyUnit;
        private string _homeExchange;
        private TimeZoneInfo _timeZone;
        private bool _usingLocalTimeZone;
        private DateFormatInfo _dateFormat;
        private Color _upColor;
        private Color _downColor;
        private Color _flashUptickColor;
        private Color _flashDowntickColor;
        private bool _isTypeAheadPrimaryOnly;

        #endregion

        #region Constructors and Destructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ExternalMarqueeHostSettings"/> class.
        /// </summary>
        public ExternalMarqueeHostSettings()
        {
            // Every setting below is read once here from the host; later changes in the host are
            // not seen by this instance.
            IBelreVoAppInternal app = new BelreVoAppInternalClass();

            // When the host is in gbp mode the unit is Pence, otherwise Pounds.
            bool isGbp = app.BritishCurrencyMode == BritishCurrencies_t.gbp;

            _britishCurrencyUnit = isGbp ? BritishCurrencyUnit.Pence : BritishCurrencyUnit.Pounds;
            _homeExchange = app.LocalExchange;

            _usingLocalTimeZone = app.IsUsingLocalTimeZone;
            // When the host is not using the local zone its zone id must name a system time zone,
            // or FindSystemTimeZoneById throws and construction fails.
            _timeZone = this._usingLocalTimeZone ? TimeZoneInfo.Local : TimeZoneInfo.FindSystemTimeZoneById(app.TimeZone);

            _dateFormat = this.GenerateDateFormatInfo(app);

            // The tick colours are fixed here, not read from the host.
            _upColor = Colors.Green;
            _downColor = Colors.Red;
            _flashDowntickColor = Colors.DarkRed;
            _flashUptickColor = Colors.Lime;
            _isTypeAheadPrimaryOnly = app.TypeAheadPrimaryOnly;
        }

        #endregion

        #region IHostApplicationSettings Implementation

        /// <summary>
        /// Gets a value indicating the British Currency Unit
        /// </summary>
        public BritishCurrencyUnit BritishCurrencyUnit
        {
            get { return this._britishCurrencyUnit; }
        }

        /// <summary>
        /// Gets a value indicating the home exchange
        /// </summary>
        public string HomeExchange
        {
            get { return this._homeExchange; }
        }

        /// <summary>
        /// Gets a <see cref="Model.DateFormatInfo"/> for the desired format.
        /// </summary>
        public DateFormatInfo DateFormat
        {
            get { return this._dateFormat; }
        }

        /// <summary>
        /// Gets the Up Arrow Color
        /// </summary>
        public Color UpColor
        {
            get { return this._upColor; }
        }

        /// <summary>
        /// Gets the Down Arrow Color
        /// </summary>
        public Color DownColor
        {
            get { return this._downColor; }
        }

        /// <summary>
        /// Gets the Uptick Color of the flashing digit
        /// </summary>
        public Color FlashUptickColor
        {
            get { return this._flashUptickColor; }
        }

        /// <summary>
        /// Gets the Down tick Color of the flashing digit
        /// </summary>
        public Color FlashDowntickColor
        {
            get { return this._flashDowntickColor; }
        }

        /// <summary>
        /// Gets a value indicating the current <see cref="TimeZoneInfo"/> for this host
        /// </summary>
        public TimeZoneInfo TimeZone
        {
            get { return this._timeZone; }
        }

        /// <summary>
        /// Gets a value indicating whether or not the host app is using the local time zone.
        /// </summary>
        public bool UsingLocalTimeZone
        {
            get { return this._usingLocalTimeZone; }
        }

        /// <summary>
        /// Gets a value indicating whether Type-Ahead should show all markets or just primary markets
        /// </summary>
        public bool IsTypeAheadPrimaryOnly
        {
            get { return this._isTypeAheadPrimaryOnly; }
        }

        #endregion

        #region Private Methods

        private DateFormatInfo GenerateDateFormatInfo(IBelreVoAppInternal app)
        {
            Contract.Requires(app != null);

            // Each of the five entries must be present and a string; the first one missing or of
            // another type makes the whole format fall back to the default, so a partly defined
            // preference is never mixed with default parts.
            string name = app.CurrentDateFormatPreference.Read("Name") as string;

            if (name == null)
                return DateFormatInfo.Default;

            string formatString = app.CurrentDateFormatPreference.Read("FormatString") as string;

            if (formatString == null)
                return DateFormatInfo.Default;

            string chartFormatString = app.CurrentDateFormatPreference.Read("ChartFormatString") as string;

            if (chartFormatString == null)
                return DateFormatInfo.Default;

            string chartAxisString = app.CurrentDateFormatPreference.Read("ChartAxisString") as string;

            if (chartAxisString == null)
                return DateFormatInfo.Default;

            string dotNetFormatString = app.CurrentDateFormatPreference.Read("DotNetFormatString") as string;

            if (dotNetFormatString == null)
                return DateFormatInfo.Default;

            // Arguments follow the order the DateFormatInfo constructor expects; keep them in step
            // with the keys read above.
            return new DateFormatInfo(
                name,
                formatString,
                chartFormatString,
                chartAxisString,
                dotNetFormatString);
        }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public void Dispose()
        {
        }

        #endregion
    }
}

using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Base for the chart-level and series-level resolvers. It keeps the stored currency setting
    /// apart from the currency used for display and for fetching.
    /// </summary>
    public abstract class CurrencyResolver
    {
        #region ctor

        /// <summary>
        /// The cache is required because display and local-currency lookups both go through it. The
        /// setting, British unit preference and ticker are stored as given, with no check.
        /// </summary>
        protected CurrencyResolver(CurrencyInfo currencySetting, BritishCurrencyUnit britPref, string ticker, TickerMetadataCache cache)
        {
            if (null == cache) throw new ArgumentNullException();

            _currencySetting = currencySetting;
            _britishCurrencyPreference = britPref;
            _ticker = ticker;
            _cache = cache;
        }

        #endregion

        #region Instance Fields

        protected readonly CurrencyInfo _currencySetting;
        protected readonly BritishCurrencyUnit _britishCurrencyPreference;
        protected readonly string _ticker;
        private readonly TickerMetadataCache _cache;

        #endregion

        #region Currency resolution

        /// <summary>
        ///     Currency to use if we actually fetch data
        /// </summary>
        public abstract string FetchCurrency { get; }

        /// <summary>
        ///     Abstracts the decision about whether or not to display LC as ISO or not. Should be used for all user facing text
        ///     that indicates currency.
        /// </summary>
        public string DisplayCurrency => Util.GetDisplayedCurrency(_ticker, _currencySetting.Currency, _britishCurrencyPreference, _cache);

        /// <summary>
        ///     What we want to show users that indicates what is serialized to the xml model.
        /// </summary>
        public string SerializedCurrency => _currencySetting.Currency;

        public CurrencyInfo GetCurrencyInfo()
        {
            return _currencySetting;
        }

        /// <summary>
        ///     Will resolve any currency combo even overrides to the correct real ISO from the underlying ticker
        ///     when the user has selected display as local currency
        /// </summary>
        /// <param name="ticker">ALVATEC ticker to map against</param>
        public string FetchRealCurrencyISO(string ticker)
        {
            string currency = FetchCurrency;
            // When the fetch currency is the local-currency marker, it becomes the ISO of the
            // given ticker. Any other value passes through unchanged.
            return ResolveLocalCurrency(_cache, ticker, currency);
        }

        /// <summary>
        ///     Utility function to get the ISO code of the underlying ticker when the user wants local currency
        /// </summary>
        /// <returns>The ISO code of the underlying ticker if the item is local currency, returns itemCurrency otherwise</returns>
        public static string ResolveLocalCurrency(TickerMetadataCache tickerCache, string ticker, string potentialTargetCurrency)
        {
            Contract.Requires(potentialTargetCurrency != null);
            Contract.Requires(ticker != null);
            Contract.Requires(tickerCache != null);

            // The metadata lookup runs even when the result is not local, so the ticker must still
            // be one the cache can look up.
            bool local = CurrencyTools.IsLocalCurrency(potentialTargetCurrency);
            TickerMetadata mdata = tickerCache.GetMetadata(ticker);
            return local ? mdata.CurrencyISO : potentialTargetCurrency;
        }

        #endregion

        /// <summary>
        /// Decides whether a proposed setting should replace the current one. A missing value on
        /// either side always counts as a change.
        /// </summary>
        public static bool ShouldCurrencyBeChanged(CurrencyResolver currentValue, CurrencyInfo proposedNewValue)
        {
            if (currentValue == null || proposedNewValue == null)
                return true;

            // A proposal that only repeats what is already shown (the display form of the stored
            // setting) is not a change. This keeps the stored value, such as the local-currency
            // marker, from being overwritten by its own resolved display text.
            if (currentValue.DisplayCurrency == proposedNewValue.Currency
                && currentValue.SerializedCurrency != proposedNewValue.Currency)
                return false;

            return true;
        }
    }
}

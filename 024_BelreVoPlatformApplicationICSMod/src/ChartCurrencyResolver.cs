using System;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Currency resolver for a whole chart. Series that have no currency of their own fall back to
    /// it.
    /// </summary>
    public class ChartCurrencyResolver : CurrencyResolver
    {
        #region ctor

        public ChartCurrencyResolver(CurrencyInfo currencySetting, BritishCurrencyUnit britPref, string ticker, TickerMetadataCache cache)
            : base(currencySetting, britPref, ticker, cache)
        {
            // The base constructor has already done this check. It is repeated here because this
            // class fills its own cache field.
            if (null == cache) throw new ArgumentNullException();

            _cache = cache;
        }

        /// <summary>
        ///     Factory method to create a "Default" currency representing the currency as it if were added
        ///     as a basic ticker.
        /// </summary>
        public static ChartCurrencyResolver CreateDefaultCurrency(TickerMetadataCache cache)
        {
            // Uses the local-currency marker with an empty ticker and the normal British unit, the
            // same as a plain ticker added with no currency choice.
            return new ChartCurrencyResolver(new CurrencyInfo(General.CurrencyTools.CurrNameLocal), BritishCurrencyUnit.Pounds, string.Empty, cache);
        }

        #endregion

        #region Instance Fields

        private readonly TickerMetadataCache _cache;

        #endregion

        #region Currency resolution

        /// <summary>
        ///     The currency of the current active graph template
        /// </summary>
        public string ActiveGraphTemplateCurrency => FetchCurrency;

        /// <summary>
        /// For a chart, the fetch currency and the display currency are worked out the same way.
        /// </summary>
        public override string FetchCurrency => General.Util.GetDisplayedCurrency(_ticker, _currencySetting.Currency, _britishCurrencyPreference, _cache);

        #endregion
    }
}

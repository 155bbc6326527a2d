using System;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Currency resolver for one series. A series with no currency of its own defers to the chart
    /// it belongs to.
    /// </summary>
    public class SeriesCurrencyResolver : CurrencyResolver
    {
        #region ctor

        public SeriesCurrencyResolver(CurrencyInfo currencySetting, BritishCurrencyUnit britPref, string ticker, ICS_Chart chart, TickerMetadataCache cache)
            : base(currencySetting, britPref, ticker, cache)
        {
            if (null == cache) throw new ArgumentNullException();

            _chartRef = chart;
            // Defaulting is fixed here by value equality with CurrencyInfo.Default, meaning an
            // empty currency string. A CurrencyInfo built from null also ends up equal to Default.
            _isDefaulted = currencySetting == CurrencyInfo.Default;
            _cache = cache;
        }

        /// <summary>
        ///     Factory method to create a "default" currency object which represents the currency for a series
        ///     that was added without a currency (for example, by the FQL engine).
        ///     Will default to the chart.
        /// </summary>
        /// <param name="chart">The chart to refer to for the hierarchy lookup</param>
        public static SeriesCurrencyResolver CreateDefault(ICS_Chart chart, TickerMetadataCache cache)
        {
            // The empty ticker is never used for fetching while defaulted, because FetchCurrency
            // asks the chart instead.
            return new SeriesCurrencyResolver(CurrencyInfo.Default, BritishCurrencyUnit.Pounds, string.Empty, chart, cache);
        }

        #endregion

        #region Instance Fields

        private readonly bool _isDefaulted;
        private readonly ICS_Chart _chartRef;
        private readonly TickerMetadataCache _cache;

        #endregion

        /// <summary>
        /// True only when the series was built with the default (empty) currency.
        /// </summary>
        public bool IsDefaulted => _isDefaulted;

        /// <summary>
        ///     Currency to use if we are not defaulting to chart.
        /// </summary>
        public override string FetchCurrency
        {
            get
            {
                // This is read each time it is called, so a change to the chart's currency carries
                // through to defaulted series. The chart passed in must not be null in this case.
                if (_isDefaulted)
                {
                    return _chartRef.CurrencyResolver.FetchCurrency;
                }
                return Util.GetDisplayedCurrency(_ticker, _currencySetting.Currency, _britishCurrencyPreference, _cache);
            }
        }
    }
}

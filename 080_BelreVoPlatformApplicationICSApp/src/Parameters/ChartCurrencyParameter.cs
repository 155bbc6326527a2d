/*
 * Exposes a price chart's currency as an application parameter and writes changes back to the
 * chart. The constructor binds Currency to the model's currency and binds IsSupported to the chart
 * type behavior's currency capability. ApplyCoreAsync sends a changed Currency to the chart.
 * Applying does nothing except log when the chart is not a price chart or when Currency already
 * matches the chart.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using Core;
    using General;
    using log4net;
    using Model;
    using Model.Proxies;
    using General.ChartTypeBehavior;

    /// <summary>
    /// Control the currency of a chart
    /// </summary>
    public class ChartCurrencyParameter : ChartParameter
    {
        private static readonly ApplicationParameterDescriptor _descriptor = new ApplicationParameterDescriptor(@"chart.currency", ParameterScope.Chart, ParameterResources.ChartCurrency_Name);
        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartCurrencyParameter));
                
        private string _currency;

        public static new ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        /// <summary>
        /// Null when the chart is not a PriceChartProxy; the constructor and ApplyCoreAsync both
        /// check for that before using it.
        /// </summary>
        private PriceChartProxy PriceChart
        {
            get { return Chart as PriceChartProxy; }
        }

        /// <summary>
        /// Gets or sets the chart currency.
        /// </summary>
        public string Currency
        {
            get { return _currency; }
            set { SetProperty(ref _currency, value); }
        }

        #region Helpers

        /// <summary>
        /// A null behavior leaves IsSupported at its previous value instead of clearing it.
        /// </summary>
        private void UpdateChartBehavior(ChartBehavior behavior)
        {
            if (behavior != null)
                IsSupported = behavior.CanChangeCurrency;
        }

        #endregion

        public ChartCurrencyParameter(ChartProxy chart)
            : base(_descriptor, chart)
        {
            // A price chart's currency follows the model; other charts have none.
            if (PriceChart != null)
                PriceChart.WeakBind(this, c => c.Currency, currency => Currency = currency);
            // Bound for every chart type, so IsSupported follows behavior changes even on charts
            // that carry no currency.
            Chart.WeakBind(this, c => c.ChartTypeBehavior, UpdateChartBehavior);
        }


        protected override System.Threading.Tasks.Task ApplyCoreAsync()
        {
            if (PriceChart == null)
            {
                Log.Error(@"Attempted to set chart currency on a non-price chart; not rejected by chart type behavior");
                return Tasks.NoOp;
            }

            // Plain string equality, so a difference in case, such as 'usd' against 'USD', counts
            // as a change and is applied.
            if (Currency == PriceChart.Currency)
            {
                Log.Info(@"Attempted to apply currency without actually changing it");
                return Tasks.NoOp;
            }

            Log.InfoFormat(@"Applying currency value; setting to '{0}'", Currency);

            // The chart takes a CurrencyInfo rather than the raw string, so the code is wrapped
            // here at apply time.
            var newCurrency = new CurrencyInfo(Currency);
            return PriceChart.SetCurrencyAsync(newCurrency);
        }
    }
}

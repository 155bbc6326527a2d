using BelreVo.Platform.Application.ICS.Application.Converters;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// A view model for currency changes.
    /// </summary>
    /// <seealso cref="BelreVo.Platform.Application.ICS.Application.Infrastructure.ViewModelBase" />
    /// <seealso cref="System.ComponentModel.IEditableObject" />
    internal class CurrencyTabViewModel : ViewModelBase, 
        ITabViewModel, 
        IEditableObject
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CurrencyTabViewModel"/> class.
        /// </summary>
        /// <param name="chartProxy">The chart proxy.</param>
        /// <param name="provider">The provider.</param>
        internal CurrencyTabViewModel(PriceChartProxy chartProxy, IServiceProvider provider):
            base(provider)
        {
            _chartProxy = chartProxy;
            _chartCurrencyParameter = new ChartCurrencyParameterViewModel(provider, new ChartCurrencyParameter(chartProxy))
            {
                IsBatchingChanges = true
            };
            // Primary currencies come first in their fixed order, followed by every other known
            // name. Union and Except drop duplicates, so a primary currency that also appears in
            // the full list is shown only once.
            this._availableChartCurrencies = _primaryCurrencies.Union(((IEnumerable<string>)CurrencyTools.GetAllCurrNames()).Except(_primaryCurrencies));
            var series = AvailableChartCurrencies.ToList();
            // The series list starts with the chart-currency entry, so a series can follow the
            // chart's currency instead of naming its own.
            series.Insert(0, CurrencyTools.CurrNameChartCurrency);
            var exceptions = new List<string>() { IcsApplicationStrings.NotAvailable };
            this._seriesListViewModel = new SeriesListViewModel<string>(chartProxy, t => t.SeriesMenuInfo.SupportsChangeCurrency,
                series, exceptions, "Currency", ChartOptionsDialogResources.Currency, s =>
                {
                    // A code with no known name falls back to the chart-currency entry, so the
                    // selector always has a valid option.
                    var name = CurrencyTools.GetNameFromCode(s);
                    if (!string.IsNullOrEmpty(name))
                    {
                        return name;
                    }

                    return CurrencyTools.CurrNameChartCurrency;
                }, provider, ser => ser.ChartTypeBehavior.CanChangeCurrency);
        }

        #region IEditableObject Implementation

        public void BeginEdit()
        {
        }

        public void EndEdit()
        {
            // The chart currency is applied before any per-series change because it runs first in
            // this list. Each call is started and not awaited, so later calls do not wait for
            // earlier ones to finish.
            var ops = new List<Action>
            {
                new Action(() => ChartCurrencyParameter.ApplyAsync())
            };
            // The query is deferred, so ProxyToListEntry and IsEnabled are read at AddRange below,
            // not at declaration.
            var actions =
                from t in SeriesListViewModel.ProxyToListEntry
                where t.Value.IsEnabled
                select new Action(() =>
                {
                    // The separator is only a divider in the list, so picking it leaves the series
                    // currency unchanged.
                    if (Separator == t.Value.SelectedOption)
                    {
                        return;
                    }

                    t.Key.SetCurrencyAsync(
                        new CurrencyInfo(CurrencyTools.GetCodeFromName(t.Value.SelectedOption)));
                });
            ops.AddRange(actions);
            foreach (var op in ops)
            {
                op();
            }
        }

        public void CancelEdit()
        {
        }

        #endregion

        /// <summary>
        /// Gets the name of the tab.
        /// </summary>
        /// <value>
        /// The name of the tab.
        /// </value>
        public string Name
        {
            get { return ChartOptionsDialogResources.Currency; }
        }

        #region Available Currencies

        /// <summary>
        /// The separator entry in the currency list
        /// </summary>
        private const string Separator = "Separator";

        /// <summary>
        /// The primary currencies
        /// </summary>
        private readonly IEnumerable<string> _primaryCurrencies = new[]
        {
            CurrencyTools.CurrNameLocal,
            CurrencyTools.CurrNameEuro,
            CurrencyTools.CurrNameUSDollar,
            CurrencyTools.CurrNameBritishPound,
            CurrencyTools.CurrNameCanadianDollar,
            CurrencyTools.CurrNameJapaneseYen,
            Separator
        };

        /// <summary>
        /// The available chart currencies
        /// </summary>
        private readonly IEnumerable<string> _availableChartCurrencies;

        /// <summary>
        /// Gets the available chart currencies.
        /// </summary>
        /// <value>
        /// The available chart currencies.
        /// </value>
        public IEnumerable<string> AvailableChartCurrencies => _availableChartCurrencies;

        #endregion

        #region Bindable Properties

        /// <summary>
        /// The chart currency parameter
        /// </summary>
        private readonly ChartCurrencyParameterViewModel _chartCurrencyParameter;

        /// <summary>
        /// The chart proxy
        /// </summary>
        private readonly PriceChartProxy _chartProxy;

        /// <summary>
        /// The series list view model
        /// </summary>
        private readonly SeriesListViewModel<string> _seriesListViewModel;

        /// <summary>
        /// Gets the chart currency parameter.
        /// </summary>
        /// <value>
        /// The chart currency parameter.
        /// </value>
        public ChartCurrencyParameterViewModel ChartCurrencyParameter => _chartCurrencyParameter;

        /// <summary>
        /// Gets the series list view model.
        /// </summary>
        /// <value>
        /// The series list view model.
        /// </value>
        public SeriesListViewModel<string> SeriesListViewModel => _seriesListViewModel;

        #endregion
    }
}

/*
 * Supplies the price chart's top toolbar with the add-series widget, quick frequency and price
 * change monitor view models, plus a command that opens the series lookup dialog. The lookup
 * command asks the chart for the adapter of its first plot asynchronously. The callback then logs
 * usage, shows the dialog, and on success parses the returned JSON into a new adapter. That
 * adapter is handed back to the chart for the same plot.
 */
namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars.PriceChartTopToolbar
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;
    using BelreVo.Platform.Application.ICS.Application.AddSeriesWidget;
    using BelreVo.Platform.Application.ICS.Application.Frequency;
    using BelreVo.Platform.Application.ICS.Application.Parameters;
    using BelreVo.Platform.Application.ICS.Application.Parameters.UI;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
    using BelreVo.Platform.Application.ICS.General.Utilities;
    using BelreVo.Platform.Application.ICS.Model;
    using BelreVo.Platform.Application.ICS.Model.Proxies;
    using BelreVo.Platform.Application.ICS.Service;
    using GalaSoft.MvvmLight.Command;
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Application.Services;
    using BelreVo.Platform.Application.ICS.Application.Logging;

    internal class PriceChartTopToolbarViewModel : TopToolbarViewModel
    {
        public override double CollapseWidthNewOpenSaveChart => 680.0;

        #region ADD SERIES WIDGET

        public double CollapseWidthAddSeries => 700;

        #endregion

        #region PRICE CHANGE MONITOR WIDGET
        public double CollapseWidthPCM => 600;
        #endregion

        #region Chart Options

        public double CollapseWidthChoptions => 550;

        #endregion

        #region SERIES LOOKUP

        public ICommand OpenSeriesLookupCommand { get; }

        private void OpenSeriesLookupCommandHandler()
        {
            // Stays empty when no price chart proxy was supplied, so the adapter request then
            // carries an empty identifier.
            var primaryActiveIdentifier = string.Empty;
            if (_priceChartProx != null)
            {
                primaryActiveIdentifier = _priceChartProx.PrimaryActiveIdentifier;
            }

            // get first plotname
            var plotName = Chart?.PlotProxies?.FirstOrDefault()?.PlotName;

            // A null chart, a null plot list or a chart with no plots all yield a null name, which
            // is treated as empty; with no plot to target, the command does nothing.
            if (plotName == null)
            {
                plotName = string.Empty;
            }

            if (string.IsNullOrEmpty(plotName))
            {
                return;
            }

            // Runs only after the chart delivers the current adapter; the parameter is then
            // replaced by the adapter parsed from the dialog response, so the dialog's result
            // rather than the original is sent back.
            Action<ICS_Adapter> callback = adapter =>
            {
                LogUsageUtilities.TryLogAsJsonValue(LogUsageUtilities.LogConstants.SeriesOps, () => new SeriesOpsLogHolder(SeriesOpsLogHolder.SeriesOpsJsonNames.MagnifyingGlass));

                var response = this.Services.GetService<IDialogServices>().LaunchSeriesLookUpDialog(adapter);

                // Any status other than Success, for example a cancelled or failed dialog, leaves
                // the chart untouched.
                if (response.Status == IcsServiceStatus.Success)
                {
                    adapter = ICS_Adapter.FromJson(response.Value);
                    foreach (var item in adapter.DataItems)
                    {
                        if (item.State == ICS_Adapter.Data.SeriesState.SS_NOOP)
                        {
                            item.State = ICS_Adapter.Data.SeriesState.SS_NOOP;
                        }
                    }

                    // Targets the plot name captured before the request, so the result goes back
                    // to the plot it came from even if the plot list changed meanwhile.
                    Chart.ProcessAdapterAsync(plotName, adapter);
                }
            };

            // The dialog is not opened here; it is opened inside the callback once the chart has
            // produced the adapter for this plot.
            Chart.RequestAdapterAsync(plotName, primaryActiveIdentifier, callback);
        }

        #endregion
        
        private readonly PriceChartProxy _priceChartProx;


        private readonly ObservableProperty<AddSeriesWidgetViewModel> _addSeriesWidgetVM;

        public AddSeriesWidgetViewModel AddSeriesWidgetVM
        {
            get
            {
                return _addSeriesWidgetVM.Value;
            }

            set
            {
                _addSeriesWidgetVM.Value = value;
            }
        }

        private readonly QuickFrequencyViewModel _chartFrequency;

        public QuickFrequencyViewModel ChartFrequency => _chartFrequency;

        private readonly PriceChangeMonitorParameterViewModel _pcmParameter;

        public PriceChangeMonitorParameterViewModel PcmParameter => _pcmParameter;

        public PriceChartTopToolbarViewModel(PriceChartProxy priceChartProxy, EngineProxy engineProx, ChartlistEngineProxy clEngine, IServiceProvider serviceProvider)
            : base(priceChartProxy, engineProx, clEngine, serviceProvider)
        {
            _priceChartProx = priceChartProxy;
            // The price change monitor parameter wraps the same chart proxy that is passed to the
            // base class.
            _pcmParameter = new PriceChangeMonitorParameterViewModel(serviceProvider, new PriceChangeMonitorParameter(_priceChartProx));

            // Created through CreateProperty under the AddSeriesWidgetVM name, so later
            // assignments go through the observable wrapper rather than a plain field.
            _addSeriesWidgetVM = CreateProperty(nameof(AddSeriesWidgetVM), new AddSeriesWidgetViewModel(this.Services, _priceChartProx));
            _chartFrequency = QuickFrequencyViewModel.CreateForChart(priceChartProxy, this.Services);

            OpenSeriesLookupCommand = new RelayCommand(OpenSeriesLookupCommandHandler);
        }

        /// <summary>
        /// Should we show the add series/comparison chart menu
        /// </summary>
        public bool ShowAddSeriesMenu { get; }

        /// <summary>
        /// Should we show the Add Series Magnifying Glass icon
        /// </summary>
        public bool ShowOpenSeriesLookup { get; }

    }
}

using System;

using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Dialogs;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
  /// <summary>View model for a Price Chart.</summary>
  public sealed class IcsPriceChartViewModel : IcsChartViewModel
  {
    /// <summary>
    /// The proxy.
    /// </summary>
    private readonly PriceChartProxy _priceChartProxy;
    #region Constructors

    /// <summary>
    /// Private so that instances come only from CreateViewModel, which runs the shared chart
    /// initialization after construction.
    /// </summary>
    private IcsPriceChartViewModel(PriceChartProxy priceChartProxy, FdsChartViewModel fdsChartVm,
      IServiceProvider services) : base(priceChartProxy, fdsChartVm, services)
    {
      _priceChartProxy = priceChartProxy;
    }

    #endregion

    #region ViewModelBase Implementation

    /// <summary>Creates the view model for the given chart and services.</summary>
    /// <param name="services"> Services provider.</param>
    /// <param name="chart"> The chart to create the view model for.</param>
    /// <returns> The chart view model.</returns>
    public static IcsPriceChartViewModel CreateViewModel(IServiceProvider services, PriceChartProxy chart,
      FdsChartViewModel fdsChartVm)
    {
      // Construction and initialization are split: InitializeChartViewModel needs the fully built
      // instance, including _priceChartProxy.
      var vm = new IcsPriceChartViewModel(chart, fdsChartVm, services);
      InitializeChartViewModel(vm, services);
      return vm;
    }
    #endregion

    /// <summary>
    /// Activates the top panel.
    /// </summary>
    protected override void ActivateTopPanel()
    {
      base.ActivateTopPanel();
      // Created once on first activation and reused on later activations, so repeated activations
      // do not rebuild the plugin.
      if(TopPanelPlugin == null)
      {
        TopPanelPlugin = new PcmPluginViewModel(_priceChartProxy, FdsChartWrapper, Services);
      }
    }
  }
}

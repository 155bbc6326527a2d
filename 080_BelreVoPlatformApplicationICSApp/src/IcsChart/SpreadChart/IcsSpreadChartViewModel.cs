/*
 * Chart view model for spread charts that adds nothing beyond the base chart view model. The
 * constructor is private and takes any ChartProxy, so instances come only from the factory, which
 * accepts only a SpreadChartProxy.
 */
using System;

using BelreVo.Platform.Application.ICS.Application.FdsChart;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.SpreadChart
{
  public sealed class IcsSpreadChartViewModel : IcsChartViewModel
  {
    #region Constructors

    private IcsSpreadChartViewModel(ChartProxy chartProxy, FdsChartViewModel fdsChartVm, IServiceProvider services) : 
      base(chartProxy, fdsChartVm, services)
    {
    }

    #endregion

    #region IcsChartViewModel Implementation

    public static IcsSpreadChartViewModel CreateViewModel(IServiceProvider services, SpreadChartProxy chart, FdsChartViewModel fdsChartVm)
    {
      var vm = new IcsSpreadChartViewModel(chart, fdsChartVm, services);
      // Base initialization runs on the finished instance before the factory returns it.
      InitializeChartViewModel(vm, services);
      return vm;
    }
    #endregion


  }
}

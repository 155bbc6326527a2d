/*
 * Plot presenter for yield curve charts that shows the chart's yield curve label at the left of
 * the plot header. It binds the chart proxy's YieldCurveLabel and runs the update once at
 * construction and again on each change.
 */
using System;

using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;


namespace BelreVo.Platform.Application.ICS.Application.IcsChart.YieldCurveChart
{
  public class IcsCurvesPlotPresenter : IcsPlotViewModel
  {
    #region Constructors

    public IcsCurvesPlotPresenter(PlotProxy plot, YieldCurveChartProxy chartProx,
      IcsYieldCurveChartViewModel chartParentVM, IServiceProvider services) : base(plot, chartProx, chartParentVM, services)
    {
      _yieldCurveLabel = this.BindProperty<string>(nameof(YieldCurveChartProxy.YieldCurveLabel), chartProx);
      _yieldCurveLabel.ValueChanged += delegate { UpdatePrimaryIdentifierLabel(); };
      UpdatePrimaryIdentifierLabel();
    }

    #endregion

    #region Private Nonstatic Methods

    private void UpdatePrimaryIdentifierLabel()
    {
      var chart = Services.GetServiceOrThrow<IChartWrapper>();
      var existingLabel = chart.GetLabelAt(_plotProx.PlotName, PrimaryCurveLabelLocation, PrimaryCurveLabelPosition);
      // The tag is inserted only when missing, so repeated updates never stack copies; the
      // trailing space separates it from any existing header text.
      if(!existingLabel.Contains(PrimaryCurveLabelPropertyName.MakeTag()))
      {
        existingLabel = existingLabel.Insert(0, PrimaryCurveLabelPropertyName.MakeTag() + " ");
        chart.SetLabelAt(_plotProx.PlotName, PrimaryCurveLabelLocation, PrimaryCurveLabelPosition, existingLabel);
      }
      // Runs on every call, tag present or not, so the header text follows the bound value through
      // the property that the tag displays.
      chart.SetAttribute(_plotProx.PlotName, SetFlags.Recurse, PrimaryCurveLabelPropertyName, _yieldCurveLabel.Value);
    }

    #endregion

    #region Private Fields

    private const string PrimaryCurveLabelPropertyName = "YIELD_CURVE_PRIMARY_IDENTIFIER";
    private const LabelPosition PrimaryCurveLabelPosition = LabelPosition.Left;
    private const LabelLocation PrimaryCurveLabelLocation = LabelLocation.Header;

    private readonly BoundProperty<string> _yieldCurveLabel;

    #endregion
  }
}

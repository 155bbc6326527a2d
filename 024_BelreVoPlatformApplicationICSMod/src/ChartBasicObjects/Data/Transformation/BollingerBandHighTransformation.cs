/*
 * Upper Bollinger band: the base class supplies the price window and deviation offset, and this
 * subclass adds that offset to the center value. Copy returns a new instance with the same
 * settings and empty state.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  /// <summary>
  /// BollingerBand High Value transformation
  /// </summary>
  public class BollingerBandHighTransformation : BollingerBandHighLowBaseTransformation {

    public const string Id = "Bollinger Band High";

    public override IIntradayTransformation Copy() {
      return new BollingerBandHighTransformation(_bollingerPeriod, _standardDeviation, _append);
    }

    public BollingerBandHighTransformation(int bollingerPeriod, double standardDeviations, bool append = false) : base(bollingerPeriod, standardDeviations, append) {
    }

    protected override double CalculateResult(double centerBand, double offset) {
      return centerBand + offset;
    }
  }
}

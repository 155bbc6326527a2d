/*
 * Lower Bollinger band: the base class computes the deviation offset over its price window, and
 * this subclass subtracts it from the center value, so center 12 with offset 3.27 gives 8.73.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public class BollingerBandLowTransformation : BollingerBandHighLowBaseTransformation {
    public const string Id = "Bollinger Band Low";

    public override IIntradayTransformation Copy() {
      return new BollingerBandLowTransformation(_bollingerPeriod, _standardDeviation, _append);
    }

    public BollingerBandLowTransformation(int bollingerPeriod, double standardDeviations, bool append = false) : base(bollingerPeriod, standardDeviations, append) {
    }

    protected override double CalculateResult(double centerBand, double offset) {
      return centerBand - offset;
    }
  }
}

/*
 * Computes one Bollinger band line tick by tick from paired center-band and price series.
 * TransformRT walks both arrays in step. TransformDataPoint drops pairs that carry NA or
 * mismatched times. CalculateDataPoint keeps a rolling window of recent prices in
 * _cachedDataPoint, tracked with _count and _lastProccessedDateTime. Once the window is full, the
 * deviation of those prices from the current center value, scaled by the multiplier, goes to the
 * subclass's CalculateResult. State persists between calls, so one instance follows one series in
 * time order.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;
using ResultData = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.ResultData;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public abstract class BollingerBandHighLowBaseTransformation : IIntradayTransformation {
    #region private fields

    private const string CenterBandKey = "CenterBand";
    private const string PriceKey = "Price";
    public const string StandardDeviationKey = "StandardDeviations";
    protected readonly int _bollingerPeriod;
    protected readonly double _standardDeviation;
    protected readonly bool _append;
    /// <summary>
    /// Price window that grows by one per new timestamp and is trimmed from the front once _count
    /// passes the period, so its size is the smaller of _count and _bollingerPeriod.
    /// </summary>
    private readonly LinkedList<double> _cachedDataPoint;
    /// <summary>
    /// Time of the last accepted tick; it decides whether a tick is new, a repeat of the current
    /// point, or too old to use.
    /// </summary>
    private DateTime _lastProccessedDateTime;
    private int _count;

    #endregion

    #region Abstract methods

    public abstract IIntradayTransformation Copy();

    #endregion

    #region Public & internal methods

    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Contract.Requires(rtTicksIn.ContainsKey(CenterBandKey));
      Contract.Requires(rtTicksIn.ContainsKey(PriceKey));
      Contract.Requires(rtTicksIn != null);
      DataPoint[] cTicks = rtTicksIn[CenterBandKey];
      DataPoint[] pTicks = rtTicksIn[PriceKey];

      int length = cTicks.Length;
      // Center and price ticks are paired by index, so both arrays must have the same length.
      Contract.Assert(length == pTicks.Length);
      var tickList = new List<DataPoint>(length);

      for (int ii = 0; ii < length; ++ii) {
        DataPoint pricePoint = pTicks[ii];
        DataPoint centerPoint = cTicks[ii];
        DataPoint outTick;
        if (TransformDataPoint(centerPoint, pricePoint, out outTick)) {
          tickList.Add(outTick);
        }
      }
      return tickList.ToArray();
    }

    #endregion

    #region Constructor

    protected BollingerBandHighLowBaseTransformation(int bollingerPeriod, double standardDeviations, bool append = false) {
      _bollingerPeriod = bollingerPeriod;
      _standardDeviation = standardDeviations;
      _append = append;
      _cachedDataPoint = new LinkedList<double>();
      _lastProccessedDateTime = NA.NAFromT<DateTime>();
      _count = 0;
    }

    #endregion

    #region private methods

    private bool TransformDataPoint(DataPoint centerPoint, DataPoint pricePoint, out DataPoint outTick) {
      outTick = null;
      DateTime centerDateTime = centerPoint.X.ValueAs<DateTime>();
      DateTime priceDateTime = pricePoint.X.ValueAs<DateTime>();
      if (centerDateTime == NA.Val || priceDateTime == NA.Val || centerDateTime != priceDateTime) {
        return false;
        // Let's ignore them. Invalid FQL data.
      }
      double centerValue = centerPoint.Y.ValueAs<double>();
      double priceValue = pricePoint.Y.ValueAs<double>();
      // Only the price is checked for NA; the center value is used as read.
      if (priceValue == NA.Val) {
        return false;
      }
      return CalculateDataPoint(centerDateTime, priceValue, centerValue, out outTick);
    }

    private bool CalculateDataPoint(DateTime tickDateTime, double priceValue, double centerValue, out DataPoint outTick) {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(priceValue != NA.Val);
      outTick = null;
      bool needPush;
      // A later timestamp, or an equal one when _append is set, counts as a new point. An earlier
      // one is dropped with no output. An equal one without _append updates the newest point in
      // place.
      if (_lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append)) {
        _count++;
        _lastProccessedDateTime = tickDateTime;
        needPush = true;
      } else if (_lastProccessedDateTime > tickDateTime) {
        return false;
      } else {
        needPush = false;
      }

      // A repeated timestamp overwrites the newest cached price rather than adding one, so live
      // updates to one bar don't widen the window.
      if (!needPush)
        _cachedDataPoint.RemoveLast();
      _cachedDataPoint.AddLast(priceValue);
      if ((_count > _bollingerPeriod) & (needPush))
        _cachedDataPoint.RemoveFirst();

      // Until a full period of ticks has arrived, the output carries NA at this time; with period
      // 3, the first two ticks return NA.
      if (_count < _bollingerPeriod) {
        outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
        return true;
      }
      // With period 3, multiplier 2, prices 10, 12, 14 and center 12, the squared distances 4, 0,
      // 4 sum to 8. Then 8/3 ≈ 2.67, its root ≈ 1.63 and the offset ≈ 3.27, so the high band ≈
      // 15.27 and the low ≈ 8.73.
      double standardDevCalc = CalculatStandardDeviation(centerValue);
      double offset = standardDevCalc*_standardDeviation;
      double result = CalculateResult(centerValue, offset);

      outTick = new DataPoint(tickDateTime, result);
      return true;
    }

    protected abstract double CalculateResult(double centerBand, double offset);

    /// <summary>
    /// Root of the mean squared distance of the cached prices from the current center value,
    /// dividing by the period rather than period minus one.
    /// </summary>
    private double CalculatStandardDeviation(double centerBand) {
      Contract.Requires(_cachedDataPoint.Count == _bollingerPeriod);
      double standardDeviationSum = 0;
      foreach (double priceValue in _cachedDataPoint) {
        standardDeviationSum += Math.Pow((priceValue - centerBand), 2);
      }
      return Math.Sqrt(standardDeviationSum/_bollingerPeriod);
    }

    #endregion
  }
}

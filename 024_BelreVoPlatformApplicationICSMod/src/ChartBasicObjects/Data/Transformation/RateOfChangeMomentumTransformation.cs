/*
 * Computes percent rate of change tick by tick, comparing each value with the value _rocDays
 * timestamps earlier. TransformDataPoint drops NA ticks. CalculateDataPoint keeps the last
 * _rocDays + 1 points in _cachedDataPoint and advances by timestamp with _count and
 * _lastProccessedDateTime. A repeated timestamp without _append replaces the newest point, and an
 * older one is dropped.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public class RateOfChangeMomentumTransformation : IIntradayTransformation {
    public const string Id = "Rate Of Change(Momentum)";
    private readonly int _rocDays;
    private readonly bool _append;
    private readonly LinkedList<DataPoint> _cachedDataPoint;
    private DateTime _lastProccessedDateTime;
    private int _count;

    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Contract.Requires(rtTicksIn.ContainsKey(TransformationKeys.ValueKey));
      Contract.Requires(rtTicksIn != null);
      DataPoint[] ticks = rtTicksIn[TransformationKeys.ValueKey];
      
      int length = ticks.Length;
      var tickList = new List<DataPoint>(length);

      for (int ii = 0; ii < length; ++ii) {
        DataPoint outDataPoint;
        if (TransformDataPoint(ticks[ii], out outDataPoint)) {
          tickList.Add(outDataPoint);
        }
      }

      return tickList.ToArray();
    }

    public IIntradayTransformation Copy() {
      return new RateOfChangeMomentumTransformation(_rocDays, _append);
    }

    public RateOfChangeMomentumTransformation(int rocDays, bool append=false) {
      _rocDays = rocDays;
      _append = append;
      _cachedDataPoint = new LinkedList<DataPoint>();
    }

    private bool TransformDataPoint(DataPoint odp, out DataPoint result) {
      Contract.Requires(odp != null);
      DateTime tickDateTime = odp.X.ValueAs<DateTime>();
      double tickValue = odp.Y.ValueAs<double>();
      result = null;
      if (tickDateTime == NA.Val || tickValue == NA.Val) {
        return false;
      }
      return CalculateDataPoint(tickDateTime, tickValue, out result);
    }

    private bool CalculateDataPoint(DateTime tickDateTime, double tickValue, out DataPoint outTick) {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(tickValue != NA.Val);
      outTick = null;
      bool needPush;
      if (_lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append)) {
        _count++;
        _lastProccessedDateTime = tickDateTime;
        needPush = true;
      } else if (_lastProccessedDateTime > tickDateTime) {
        return false;
      } else {
        needPush = false;
      }

      // A repeated timestamp updates the newest cached point in place, so the window keeps the
      // same span.
      if (!needPush)
        _cachedDataPoint.RemoveLast();
      _cachedDataPoint.AddLast(new DataPoint(tickDateTime, tickValue));

      // The first _rocDays ticks have no value that far back and return NA.
      if (_count < _rocDays + 1) {
        outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
        return true;
      }

      // Trimming comes after the NA check, once the window has grown to _rocDays + 2, leaving the
      // oldest point exactly _rocDays timestamps back.
      if ((_count > _rocDays + 1) & needPush) {
        _cachedDataPoint.RemoveFirst();
      }
      double currI = CalculateCurrentTickResult(tickValue);
      outTick = new DataPoint(tickDateTime, currI);
      return true;
    }

    private double CalculateCurrentTickResult(double currentTickValue) {
      Contract.Requires(_cachedDataPoint.Count == _rocDays + 1);

      double previousCloseValue = _cachedDataPoint.First.Value.Y.ValueAs<double>();
      double resultI;
      if (!currentTickValue.AlmostEqual(0) && !previousCloseValue.AlmostEqual(0)) {
        // With _rocDays 2 and values 100, 105, 110, the result is 100 × (110/100 − 1) = 10. A next
        // value of 99 compares with 105 and gives about −5.71. A zero on either side yields NA.
        resultI = 100*((currentTickValue/previousCloseValue) - 1);
      }
      else {
        resultI = NA.NAFromT<double>();
      }
      return resultI;
    }
  }
}

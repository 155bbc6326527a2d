/*
 * Computes an exponential moving average tick by tick from one input series. TransformRT picks the
 * live value series or the historical EMA series, then filters NA ticks. CalculateDataPoint keeps
 * _count, _lastProccessedDateTime, the first period values in _savedDataPoint, and the last two
 * results. On the live value series the first period ticks seed the average with their simple
 * mean. After that, each tick blends its value with the previous result by the smoothing factor.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using ResultData = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.ResultData;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  /// <summary>
  /// Exponential Moving Average.
  /// </summary>
  public class ExponentialMovingAverageTransformation : IIntradayTransformation {
    public const string Id = "Exponential Moving Average";
    public const string AlwaysPushBackDataKey = "AlwaysPushBackData";
    private readonly double _percent;
    private readonly int _backwardFacingPeriod;
    private readonly bool _append;
    private double _previousResult;
    private double _currentResult;
    private DateTime _lastProccessedDateTime;
    private readonly List<double> _savedDataPoint;
    int _count;

    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Contract.Requires(rtTicksIn.ContainsKey(TransformationKeys.ValueKey) || 
                        rtTicksIn.ContainsKey(TransformationKeys.EmaHistoricalValueKey));
      Contract.Requires(rtTicksIn != null);

      // The live value series is used when the input has a "Value" entry, otherwise the historical
      // EMA series; the chosen key also decides whether the seeding phase runs.
      var transformKey = rtTicksIn.ContainsKey("Value") ? 
                          TransformationKeys.ValueKey : TransformationKeys.EmaHistoricalValueKey;
      DataPoint[] ticks = rtTicksIn[transformKey];

      int length = ticks.Length;
      var tickList = new List<DataPoint>(length);
      for (int ii = 0; ii < length; ++ii) {
        DataPoint outDataPoint;
        if (TransformDataPoint(ticks[ii], transformKey, out outDataPoint)) {
          tickList.Add(outDataPoint);
        }
      }
      return tickList.ToArray();
    }

    public IIntradayTransformation Copy() {
      return new ExponentialMovingAverageTransformation(_backwardFacingPeriod, _append);
    }

    public ExponentialMovingAverageTransformation(int backwardFacingPeriod, bool append = false) {
      Contract.Requires(backwardFacingPeriod > 1);
      _backwardFacingPeriod = backwardFacingPeriod;
      // Smoothing factor 2/(N+1): N 9 gives 0.2, N 3 gives 0.5.
      _percent = 2d / (1d + backwardFacingPeriod);
      _append = append;
      _savedDataPoint = new List<double>(_backwardFacingPeriod);
      _count = 0;
      _previousResult = _currentResult = NA.NAFromT<double>();
      _lastProccessedDateTime = NA.NAFromT<DateTime>();
    }

    private bool TransformDataPoint(DataPoint odp, string key, out DataPoint result) {
      Contract.Requires(odp != null);
      DateTime tickDateTime = odp.X.ValueAs<DateTime>();
      double tickValue = odp.Y.ValueAs<double>();
      result = null;
      if (tickDateTime == NA.Val || tickValue == NA.Val) {
        return false;
      }
      return CalculateDataPoint(tickDateTime, tickValue, key, out result);
    }

    private bool CalculateDataPoint(DateTime tickDateTime, double tickValue, string transformKey, out DataPoint outTick) {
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
      // Seeding runs only on the live value key and only for the first N timestamps, with a
      // repeated timestamp replacing the newest saved value. For N 3 with values 2, 4, 6, the
      // output is NA, NA, then the mean 4.
      if (transformKey.Equals(TransformationKeys.ValueKey) && _count <= _backwardFacingPeriod) {
        if (needPush) {
          _savedDataPoint.Add(tickValue);
        }
        else {
          _savedDataPoint.RemoveAt(_savedDataPoint.Count-1);
          _savedDataPoint.Add(tickValue);
        }
        if (_count == _backwardFacingPeriod) {
          var avgResult = CalculateAverage();
          _currentResult = avgResult;
          outTick = new DataPoint(tickDateTime, _currentResult);
        } else {
          outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
        }
        return true;
      }

      // _previousResult moves forward only when a new timestamp starts, so every update within one
      // timestamp blends against the same earlier result. After seed 4 with factor 0.5, value 8
      // gives 6, and a same-time update to 10 gives 7 rather than 8.5. Right after seeding
      // _previousResult is still NA and takes the seed here.
      if (needPush || _previousResult == NA.Val) {
        _previousResult = _currentResult;
      }
      var lastTickResult = _previousResult;
      double currentTickValue = tickValue;
      double currentTickResult = CalculateCurrentTickResult(currentTickValue, lastTickResult);
      outTick = new DataPoint(tickDateTime, currentTickResult);
      _currentResult = currentTickResult;
      return true;
    }

    private double CalculateAverage() {
      Contract.Requires(_savedDataPoint.Count == _backwardFacingPeriod);
      return _savedDataPoint.Average();
    }

    private double CalculateCurrentTickResult(double currentTickValue, double lastTickResult) {
      // With no earlier result, as on the first tick of the historical key path, the tick's own
      // value starts the series.
      if (lastTickResult == NA.Val) {
        return currentTickValue;
      }
      return currentTickValue * _percent + lastTickResult * (1 - _percent);
    }
  }
}

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
  /// <summary>
  ///   Implements the Relative Strength Index (RSI) transformer.
  /// </summary>
  /// <remarks>
  ///   The RSI calculates the upward and the downward changes.  In a general scenario, it is inital calculated by the simple
  ///   average over the first n days, and afterwards cumulatively.  In order to be compatibile with the real time charting
  ///   system it was implemented completely cumulative pretending that the initialization has been calculated using the simple
  ///   average.  In order to implement this initialized cumulative average, one has to save the first n days separately so that
  ///   they stay averaged over n days.  The resulting average in this special case is a bit different by reason of rounding,
  ///   but only in the 16th decimal.
  /// </remarks>
  public class RelativeStrengthIndexTransformation : IIntradayTransformation
  {
    #region Constants

    /// <summary>
    ///   The identifier of this RSI transformer.
    /// </summary>
    public const string Id = "Relative Strength Index (RSI)";

    #endregion

    #region Private Fields

    /// <summary>The backward period used to determine the number of one displayed period.</summary>
    private readonly int _backwardPeriod;

    /// <summary>
    ///   <para>Indicates whether to append the current data point to the RT data or replace the current one by the forward.</para>
    ///   <para>
    ///     If true, then the current data point will be appended as a new data point. Otherwise, it will replace the
    ///     existing one.
    ///   </para>
    /// </summary>
    private readonly bool _append;

    /// <summary>Cached the last processed date time.</summary>
    private DateTime _lastProccessedDateTime;

    /// <summary>The number of values added to the collection.</summary>
    private int _count;

    /// <summary>A collection of the first n values so that the first n averaged values can be calculated.</summary>
    private readonly LinkedList<double> _savedDataPoint;

    /// <summary> The cached up and down value of the last two tick values. </summary>
    private Tuple<double, double> _previousUpDown;

    /// <summary>
    /// Latest smoothed up and down averages; each new timestamp copies them into _previousUpDown
    /// before they are recomputed.
    /// </summary>
    private Tuple<double, double> _currentUpDown;

    /// <summary>The previous tick value.</summary>
    private double _previousTickValue;

    /// <summary>The current tick value.</summary>
    private double _currenTickValue;

    #endregion

    /// <summary>
    ///   Require input price data
    /// </summary>
    /// <param name="rtTicksIn"> The input price data </param>
    /// <returns></returns>
    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
    {
      // The key check dereferences the dictionary before the null check on the next line runs.
      Contract.Requires(rtTicksIn.ContainsKey(TransformationKeys.ValueKey));
      Contract.Requires(rtTicksIn != null);

      var values = rtTicksIn[TransformationKeys.ValueKey];
      var length = values.Length;
      var result = new List<DataPoint>(length);
      for (var index = 0; index < length;  index++)
      {
        // Ticks with an NA timestamp or value, or older than the last processed timestamp, produce
        // no output, so the result can be shorter than the input.
        if (TransformDataPoint(values[index], out var calculated))
        {
          result.Add(calculated);
        }
      }

      return result.ToArray();
    }

    /// <summary>
    ///   Copy transformation
    /// </summary>
    /// <returns> A new transformation </returns>
    public IIntradayTransformation Copy()
    {
      // The copy starts with empty state; cached ticks and averages are not carried over.
      return new RelativeStrengthIndexTransformation(_backwardPeriod, _append);
    }

    /// <summary>
    ///   Standard RSI constructor.  Inits all fields.
    /// </summary>
    /// <param name="backwardPeriod"> The backward ward period </param>
    /// <param name="append">
    ///   <para>Indicates whether to append the current data point to the RT data or replace the current one by the forward.</para>
    ///   <para>
    ///     If true, then the current data point will be appended as a new data point. Otherwise, it will replace the
    ///     existing one.
    ///   </para>
    /// </param>
    public RelativeStrengthIndexTransformation(int backwardPeriod, bool append = false)
    {
      Contract.Requires(backwardPeriod > 0);

      _backwardPeriod = backwardPeriod;
      _append = append;
      // Starting at NA lets the first real tick count as a new timestamp, provided NA compares
      // below every real timestamp.
      _lastProccessedDateTime = NA.Val;
      _count = 0;
      _savedDataPoint = new LinkedList<double>();
      _currentUpDown = _previousUpDown = new Tuple<double, double>(NA.NAFromT<double>(), NA.NAFromT<double>());
      _previousTickValue = _currenTickValue = NA.Val;
    }

    /// <summary>
    ///   Filters out NA points and calculates the RSI for the specified data point.
    /// </summary>
    /// <param name="odp"> Tick out of RsiList </param>
    /// <param name="result"> Calculated tick </param>
    private bool TransformDataPoint(DataPoint odp, out DataPoint result)
    {
      Contract.Requires(odp != null);

      var dateTime = odp.X.ValueAs<DateTime>();
      var newTickValue = odp.Y.ValueAs<double>();
      result = null;
      return dateTime != NA.Val && newTickValue != NA.Val && CalculateDataPoint(dateTime, newTickValue, out result);
    }

    /// <summary>
    ///   <para>Implement the calculation of RSI.</para>
    ///   <para> If there is multiple ticks in a same date-time, then use the latest tick value to calculate the result.</para>
    /// </summary>
    /// <param name="tickDateTime"> Datetime of the tick </param>
    /// <param name="tickValue"> Value of the tick </param>
    /// <param name="outTick"> Output of this Transformation Tick </param>
    /// <returns> True - process this tick; false - ignore this tick.   </returns>
    private bool CalculateDataPoint(DateTime tickDateTime, double tickValue, out DataPoint outTick)
    {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(tickValue != NA.Val);

      outTick = null;

      // A tick counts as new when its time is later, or equal while appending; an equal time
      // without appending replaces the last tick.
      var insideLastProccessedDateTime = _lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append);
      if (insideLastProccessedDateTime)
      {
        // New DateTime.  Increment the counter and store current date.
        ++_count;
        _lastProccessedDateTime = tickDateTime;
        // The previous value only moves on a new timestamp, so repeated ticks at one time all
        // measure their change against the same earlier tick.
        _previousTickValue = _currenTickValue;
      }
      else if (_lastProccessedDateTime > tickDateTime)
      {
        // Ticks older than the last processed time are dropped without touching any state.
        return false;
      }

      _currenTickValue = tickValue;

      // The first n+1 distinct timestamps fill the seed list; n=14 needs 15 prices to give 14
      // changes.
      if (_count <= _backwardPeriod + 1)
      {
        // We need n + 1 values to calculate the first rsi value.  All other values will be set to NA but still come through (charting platform requirement).
        if (!insideLastProccessedDateTime)
        {
          // A replacement overwrites the last seeded price instead of growing the list.
          _savedDataPoint.RemoveLast();
        }

        _savedDataPoint.AddLast(tickValue);

        if (_count == _backwardPeriod + 1)
        {
          // The first RSI value calcualted with the initialized average value.
          var initialAvgUpDown = InitialAverageUpDown();
          // Stored so that the first smoothed step after seeding starts from the simple average of
          // the first n changes.
          _currentUpDown = initialAvgUpDown;
          outTick = new DataPoint(tickDateTime, CalculateResult(initialAvgUpDown.Item1, initialAvgUpDown.Item2));
        }
        else
        {
          outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
        }

        return true;
      }

      // Remember the last previous tick values so that if the tick has the same date.  This is important when the transformation processes multiple intraday RT updates.

      if (insideLastProccessedDateTime)
      {
        // Only a new timestamp advances the base average; a replacement recomputes from the same
        // base and overwrites the current one.
        _previousUpDown = _currentUpDown;
      }

      // Smoothing step: n=14, previous up 1.0, new up 2.8 gives (1.0*13+2.8)/14 = 1.1286.
      var currentAvgUpDown = CalculateCurrentAverageUpDown(_previousUpDown.Item1, _previousUpDown.Item2, _previousTickValue, _currenTickValue);
      _currentUpDown = currentAvgUpDown;
      outTick = new DataPoint(tickDateTime, CalculateResult(currentAvgUpDown.Item1, currentAvgUpDown.Item2));
      return true;
    }

    /// <summary>
    ///   Calculates the initial average up down for the first n values.  The has a small deviation for the simple average
    ///   calculation (16th decimal).
    /// </summary>
    private Tuple<double, double> InitialAverageUpDown()
    {
      // Only valid once exactly n+1 prices have been seeded.
      Contract.Requires(_savedDataPoint.Count == _backwardPeriod + 1);

      double total1 = 0, total2 = 0;
      var current = _savedDataPoint.First;
      while (current != null)
      {
        var preNode = current.Previous;
        // The first node has no predecessor, so n+1 prices yield exactly n changes.
        if (preNode == null)
        {
          current = current.Next;
          continue;
        }

        var currentValue = current.Value;
        var previousValue = preNode.Value;
        var upDown = CalculateUpDown(previousValue, currentValue);
        total1 += upDown.Item1;
        total2 += upDown.Item2;
        current = current.Next;
      }

      // Dividing by n rather than the n+1 node count, e.g. changes +1, -2, +3 with n=3 give avgUp
      // 4/3 and avgDown 2/3.
      var avgUp = total1 / _backwardPeriod;
      var avgDown = total2 / _backwardPeriod;
      return new Tuple<double, double>(avgUp, avgDown);
    }

    /// <summary>
    ///   Calculates the current average up down.
    /// </summary>
    private Tuple<double, double> CalculateCurrentAverageUpDown(double previousUp, double previousDown, double previousTickValue, double currentTickValue)
    {
      var upDown = CalculateUpDown(previousTickValue, currentTickValue);
      // Calculate the new up and down values
      var up = upDown.Item1;
      var down = upDown.Item2;
      // An NA in either previous average carries NA forward.
      if (previousUp == NA.Val || previousDown == NA.Val)
      {
        return new Tuple<double, double>(NA.Val, NA.Val);
      }

      var avgUp = (previousUp * (_backwardPeriod  - 1) + up) / _backwardPeriod ;
      var avgDown = (previousDown * (_backwardPeriod  - 1) + down) / _backwardPeriod;
      return new Tuple<double, double>(avgUp, avgDown);
    }

    /// <summary>
    ///   Calculates the up and down values based on the previous and the current tick.
    /// </summary>
    /// <returns> Tuple of calculated up and down value </returns>
    private Tuple<double, double> CalculateUpDown(double previousValue, double currentValue)
    {
      var d = currentValue - previousValue;

      var up = Math.Max(d, 0d);
      // Down is stored positive, so a drop of 0.5 gives up 0 and down 0.5.
      var down = Math.Min(d, 0d) * -1;

      return new Tuple<double, double>(up, down);
    }

    /// <summary>
    ///   Calculates the RSI.  The formula of RSI is RSI = 100 - 100/(1 + avgUp/avgDown).
    /// </summary>
    /// <returns> Calculated RSI </returns>
    private double CalculateResult(double avgUp, double avgDown)
    {
      // A near-zero average loss returns NA rather than 100, avoiding a division by zero.
      if (avgUp == NA.Val || avgDown == NA.Val || avgDown.AlmostEqual(0))
      {
        return NA.Val;
      }

      var rs = avgUp / avgDown;
      // avgUp 2, avgDown 1 gives rs 2 and RSI 100-100/3 = 66.67.
      return 100 - (100 / (1 + rs));
    }
  }
}

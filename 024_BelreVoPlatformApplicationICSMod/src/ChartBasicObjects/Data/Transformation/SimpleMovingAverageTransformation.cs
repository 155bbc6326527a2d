using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
  /// <summary>
  ///   Implements the Simple Moving Average (SMA) transformer using for Stochastic type charts.
  /// </summary>
  public class SimpleMovingAverageTransformation : IIntradayTransformation
  {
    #region private fields

    /// <summary> The backward period used to determine the number of one displayed period. </summary>
    private readonly int _backwardFacingPeriods;

    /// <summary>
    ///   <para>Indicates whether to append the current data point to the RT data or replace the current one by the forward.</para>
    ///   <para>
    ///     If true, then the current data point will be appended as a new data point. Otherwise, it will replace the
    ///     existing one.
    ///   </para>
    /// </summary>
    private readonly bool _append;

    /// <summary>The cached data point.</summary>
    private readonly LinkedList<double> _cachedDataPoint;

    /// <summary>Cached the last processed date time.</summary>
    private DateTime _lastProccessedDateTime;

    /// <summary>The number of values added to the collection.</summary>
    private double _count;
    #endregion

    #region Constants

    /// <summary>
    ///   The identifier of this SMA transformer.
    /// </summary>
    public const string Id = "Simple Moving Average";

    #endregion

    /// <summary>
    ///   Calculate result based on input data
    /// </summary>
    /// <param name="rtTicksIn"> The input price data </param>
    /// <returns></returns>
    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
    {
      Contract.Requires(rtTicksIn.ContainsKey(TransformationKeys.ValueKey));
      // The key check above dereferences the dictionary before this null check runs.
      Contract.Requires(rtTicksIn != null);

      var values = rtTicksIn[TransformationKeys.ValueKey];
      var length = values.Length;
      var result = new List<DataPoint>(length);
      for (var index = 0; index < length; ++index)
      {
        if (TransformDataPoint(values[index], out DataPoint calculated))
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
      // The copy starts with an empty window and count.
      return new SimpleMovingAverageTransformation(_backwardFacingPeriods, _append);
    }

    /// <summary>
    ///   Standard SMA constructor.  Inits all fields.
    /// </summary>
    /// <param name="backwardFacingPeriod"> The backward ward period </param>
    /// <param name="append">
    ///   <para>Indicates whether to append the current data point to the RT data or replace the current one by the forward.</para>
    ///   <para>
    ///     If true, then the current data point will be appended as a new data point. Otherwise, it will replace the
    ///     existing one.
    ///   </para>
    /// </param>
    public SimpleMovingAverageTransformation(int backwardFacingPeriod, bool append = false)
    {
      // The period must be at least 1.
      Contract.Requires(backwardFacingPeriod > 0);

      _backwardFacingPeriods = backwardFacingPeriod;
      _append = append;
      _cachedDataPoint = new LinkedList<double>();
      _lastProccessedDateTime = NA.NAFromT<DateTime>();
      _count = 0;
    }

    /// <summary>
    ///   Filter out the NA point
    /// </summary>
    /// <param name="odp"></param>
    /// <param name="result"></param>
    /// <returns></returns>
    private bool TransformDataPoint(DataPoint odp, out DataPoint result)
    {

      Contract.Requires(odp != null);

      var dateTime = odp.X.ValueAs<DateTime>();
      var newTickValue = odp.Y.ValueAs<double>();
      result = null;
      return dateTime != NA.Val && newTickValue != NA.Val && CalculateDataPoint(dateTime, newTickValue, out result) 
        ;
    }

    /// <summary>
    ///   <para>Implement the calculation of SMA.</para>
    ///   <para> If there is multiple ticks in a same date-time, then use the latest tick value to calculate the result.</para>
    /// </summary>
    /// <param name="tickDateTime"> Datetime of the tick </param>
    /// <param name="tickValue"> Value of the tick </param>
    /// <param name="outTick"> Output of this Transformation Tick </param>
    /// <returns></returns>
    private bool CalculateDataPoint(DateTime tickDateTime, double tickValue, out DataPoint outTick)
    {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(tickValue != NA.Val);

      outTick = null;

      // Same timestamp rule as the other transformations: later time, or equal time while
      // appending, starts a new slot.
      var insideLastProccessedDateTime = _lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append);
      if (insideLastProccessedDateTime)
      {
        // New DateTime.  Increment the counter and store current date.
        ++_count;
        _lastProccessedDateTime = tickDateTime;
      }
      else if (_lastProccessedDateTime > tickDateTime)
      {
        // Ticks older than the last processed time are dropped.
        return false;
      }

      if (!insideLastProccessedDateTime)
      {
        // A same-time replacement swaps the newest cached value, keeping the window size
        // unchanged.
        _cachedDataPoint.RemoveLast();
      }

      // cache new tick
      _cachedDataPoint.AddLast(tickValue);

      // Until n timestamps have been seen, output is NA but still emitted.
      if (_count < _backwardFacingPeriods)
      {
        // we need _backwardFacingPeriod values to calculate the SMA. All other values will be set to NA but still come through (charting platform requirement).
        outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
      }
      else
      {
        // Trimming only on a new timestamp after the window is full keeps exactly n values; a
        // replacement already kept the size.
        if (_count > _backwardFacingPeriods && insideLastProccessedDateTime)
        {
          _cachedDataPoint.RemoveFirst();
        }

        var ret = CalculateCurrentTickResult();
        outTick = new DataPoint(tickDateTime, ret);
      }

      return true;
    }

    /// <summary>
    ///   Calculate the SMA
    /// </summary>
    /// <returns></returns>
    private double CalculateCurrentTickResult()
    {
      Contract.Requires(_cachedDataPoint.Count == _backwardFacingPeriods);
      // Window 2, 4, 6 with n=3 averages to 4.
      return _cachedDataPoint.Average();
    }
  }
}

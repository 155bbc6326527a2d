using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
  /// <summary>
  /// Implements the Stochastic Oscillator %K transformer.
  /// </summary>
  /// <remarks>
  ///   The Stochastic Oscillator %K compares the price value to the range of {high - low} of the kPeriod. It
  ///   is calculated by 100 * {Price - Low} / {High - Low}.  The Low and High are the lowest low and the highest high of the
  ///   kPeriod up to the respective date.  Both {Price - Low} and {High - Low} are smoothed by a simple moving average over
  ///   the slowing periods before they are divided.
  /// </remarks>
  public class StochasticOscillatorKTransformation : IIntradayTransformation
  {
    #region Constants

    /// <summary>
    ///   The High key
    /// </summary>
    private const string HighKey = "High";

    /// <summary>
    ///   The low key
    /// </summary>
    private const string LowKey = "Low";

    /// <summary>
    ///   The price key.
    /// </summary>
    private const string PriceKey = "Price";

    /// <summary>
    ///   Periods used to create the %K-line.
    /// </summary>
    public const string KPeriodKey = "K Periods";

    /// <summary>
    ///   Used to create the SlowK-line from the %K-line.
    /// </summary>
    public const string KSlowPeriodKey = "K Slowing Periods";

    /// <summary>
    ///   The identifier of this StochasticOscillatorK transformer.
    /// </summary>
    public const string Id = "Stochastic Oscillator %K";

    #endregion

    #region Private fields

    /// <summary> Periods used to create the %K-line. </summary>
    private readonly int _kPeriod;

    /// <summary> Used to create the SlowK-line from the %K-line. </summary>
    private readonly int _kSlowPeriod;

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

    /// <summary>The high and low values during the kPeriod.</summary>
    private readonly LinkedList<Tuple<double, double>> _cachedHighLow;

    /// <summary>The sma transformation for price low.</summary>
    private readonly SimpleMovingAverageTransformation _priceLowOffsetTran;

    /// <summary>The sma transformation for high low.</summary>
    private readonly SimpleMovingAverageTransformation _highLowOffsetTran;

    #endregion

    /// <summary>
    ///   Calculate with real time ticks
    /// </summary>
    /// <param name="rtTicksIn"> Information of HighKey, LowKey, PriceKey and their tick value </param>
    /// <returns></returns>
    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
    {
      // These key checks dereference the dictionary before the null check below.
      Contract.Requires(rtTicksIn.ContainsKey(HighKey));
      Contract.Requires(rtTicksIn.ContainsKey(LowKey));
      Contract.Requires(rtTicksIn.ContainsKey(PriceKey));
      Contract.Requires(rtTicksIn != null);

      var hTicks = rtTicksIn[HighKey];
      var lTicks = rtTicksIn[LowKey];
      var clTicks = rtTicksIn[PriceKey];

      var length = clTicks.Length;
      // The three input series are paired by index, so they must have equal length.
      Contract.Assert(hTicks.Length == length);
      Contract.Assert(lTicks.Length == length);
      var result = new List<DataPoint>(length);
      for (var index = 0; index < length; ++index)
      {
        var clTick = clTicks[index];
        var hTick = hTicks[index];
        var lTick = lTicks[index];

        if (TransformDataPoint(clTick, hTick, lTick, out DataPoint calculated))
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
      // The copy builds fresh inner SMAs and an empty high/low window.
      return new StochasticOscillatorKTransformation(_kPeriod, _kSlowPeriod, _append);
    }

    /// <summary>
    ///   Initializes a new instance of the <see cref="StochasticOscillatorKTransformation" /> class.
    /// </summary>
    /// <param name="kPeriod"> Periods used to create the %K-line. </param>
    /// <param name="kSlowPeriod"> Used to create the SlowK-line from the %K-line. </param>
    /// <param name="append">
    ///   <para>Indicates whether to append the current data point to the RT data or replace the current one by the forward.</para>
    ///   <para>
    ///     If true, then the current data point will be appended as a new data point. Otherwise, it will replace the
    ///     existing one.
    ///   </para>
    /// </param>
    public StochasticOscillatorKTransformation(int kPeriod, int kSlowPeriod, bool append = false)
    {
      Contract.Requires(kPeriod > 0);
      Contract.Requires(kSlowPeriod > 0);
      // Init the values
      _kPeriod = kPeriod;
      _kSlowPeriod = kSlowPeriod;
      _append = append;
      // Two separate SMAs with the same slowing period and append mode smooth the numerator and
      // the denominator independently.
      _priceLowOffsetTran = new SimpleMovingAverageTransformation(_kSlowPeriod, append);
      _highLowOffsetTran = new SimpleMovingAverageTransformation(_kSlowPeriod, append);
      _cachedHighLow = new LinkedList<Tuple<double, double>>();
      _lastProccessedDateTime = NA.Val;
      _count = 0;
    }

    /// <summary>
    ///   Filter out NA points
    /// </summary>
    /// <param name="pricePoint"></param>
    /// <param name="highPoint"></param>
    /// <param name="lowPoint"></param>
    /// <param name="outTick"></param>
    private bool TransformDataPoint(DataPoint pricePoint, DataPoint highPoint, DataPoint lowPoint, out DataPoint outTick)
    {
      outTick = null;

      // if any X value is NA or the X values differ, ignore this tick
      var dateTime = pricePoint.X.ValueAs<DateTime>();
      var hDateTime = highPoint.X.ValueAs<DateTime>();
      var lDateTime = lowPoint.X.ValueAs<DateTime>();
      // A tick is used only when price, high and low carry the same non-NA timestamp.
      if (dateTime == NA.Val || hDateTime == NA.Val || lDateTime == NA.Val || lDateTime != dateTime || hDateTime != dateTime)
      {
        return false;
      }

      // if any Y value is NA, ignore this tick
      var p = pricePoint.Y.ValueAs<double>();
      var hValue = highPoint.Y.ValueAs<double>();
      var lValue = lowPoint.Y.ValueAs<double>();
      return p != NA.Val && hValue != NA.Val && lValue != NA.Val
             && CalculateDataPoint(dateTime, p, hValue, lValue, out outTick);
    }

    /// <summary>
    ///   <para>Implement the calculation of Stochastic Oscillator %K line.</para>
    ///   <para> If there is multiple ticks in a same date-time, then use the latest tick value to calculate the result.</para>
    /// </summary>
    /// <param name="tickDateTime"> Datetime of the tick </param>
    /// <param name="priceValue">   The price value. </param>
    /// <param name="highValue">   The high value. </param>
    /// <param name="lowValue"> Value of the low </param>
    /// <param name="outTick"> Output of this Transformation Tick </param>
    /// <returns> True - process this tick; false - ignore this tick.   </returns>
    private bool CalculateDataPoint(DateTime tickDateTime, double priceValue, double highValue, double lowValue,
      out DataPoint outTick)
    {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(priceValue != NA.Val);
      Contract.Requires(highValue != NA.Val);
      Contract.Requires(lowValue != NA.Val);

      outTick = null;

      // A later time, or an equal time while appending, starts a new slot; an equal time otherwise
      // replaces the last one.
      var insideLastProccessedDateTime = _lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append);
      if (insideLastProccessedDateTime)
      {
        // New DateTime.  Increment the counter and store current date.
        ++_count;
        _lastProccessedDateTime = tickDateTime;
      }
      else if (_lastProccessedDateTime > tickDateTime)
      {
        return false;
      }


      if (!insideLastProccessedDateTime)
      {
        // A replacement swaps the newest high/low pair, so the window holds one pair per
        // timestamp.
        _cachedHighLow.RemoveLast();
      }

      // cache new tick
      _cachedHighLow.AddLast(new Tuple<double, double>(highValue, lowValue));

      // The oldest pair is dropped only on a new timestamp beyond kPeriod, keeping exactly kPeriod
      // pairs.
      if (_count > _kPeriod && insideLastProccessedDateTime)
      {
        _cachedHighLow.RemoveFirst();
      }

      // Ticks before kPeriod timestamps give NA, and the inner SMAs are not fed during this phase.
      if (_count < _kPeriod)
      {
        // we need _kPeriod values to calculate the k line. All other values will be set to NA but still come through (charting platform requirement).
        outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
      }
      else
      {
        // Every tick from the kPeriod-th timestamp on feeds both inner SMAs with the same
        // timestamp, so their replace and append steps stay aligned with this window.
        var result = CalculateResult(tickDateTime, priceValue);
        outTick = new DataPoint(tickDateTime, result);
      }

      return true;
    }

    /// <summary>
    /// Calculate the result using the high and low value previously over the period.
    ///   <para> If there is multiple ticks in a same date-time, then use the latest tick value to calculate the result.</para>
    /// </summary>
    /// <param name="tickDateTime"> Datetime of the tick </param>
    /// <param name="price"> The price used to calculate result. </param>
    /// <returns></returns>
    private double CalculateResult(DateTime tickDateTime, double price)
    {
      // Calculate the price - low and high - low offsets over the kPeriod
      var priceLowHighLowOffset = CalculatePriceLowHighLowOffset(price);

      // calculate price - low average, across the SMA period of Slowing Periods constant in Stochastic changed user input
      if (!SmaPriceLowHighLowOffset(tickDateTime, priceLowHighLowOffset.Item1, priceLowHighLowOffset.Item2, out var priceSma, out var highSma))
      {
        // Only reached if an inner SMA produced no point, for example because it judged the
        // timestamp older than its last one.
        return NA.Val;
      }

      // a zero high-low average or an NA average yields NA
      if (highSma.AlmostEqual(0) || priceSma == NA.Val || highSma == NA.Val)
      {
        return NA.Val;
      }

      // Smoothed price-low 3 over smoothed high-low 4 gives 75.
      return priceSma / highSma * 100.0;
    }

    /// <summary>
    /// Calculate the price low and high low offset.
    /// </summary>
    /// <returns> A <see cref="Tuple" /> with Item1 as Price - Low and Item2 as High - Low for calculating k line. </returns>
    private Tuple<double, double> CalculatePriceLowHighLowOffset(double price)
    {
      // Valid only after the window holds exactly kPeriod pairs.
      Contract.Requires(_cachedHighLow.Count == _kPeriod);

      var highestHigh = _cachedHighLow.Select(x => x.Item1).Max();
      var lowestLow = _cachedHighLow.Select(x => x.Item2).Min();
      // Price 105 with lowest low 100 and highest high 110 gives offsets 5 and 10.
      var priceLowOffset = price - lowestLow;
      var highLowOffset = highestHigh - lowestLow;

      return new Tuple<double, double>(priceLowOffset, highLowOffset);
    }

    /// <summary>
    ///   Calculates the SMA of price low and high low offset.
    /// </summary>
    /// <param name="tickDateTime">Used to calculate the SMA.</param>
    /// <param name="priceLowOffset">Price offset to low value.</param>
    /// <param name="highLowOffset">High offset to low value.</param>
    /// <param name="smaPriceLow">DataPoint for SMA of price low.</param>
    /// <param name="smaHighLow">DataPoint for SMA of high low.</param>

    private bool SmaPriceLowHighLowOffset(DateTime tickDateTime, double priceLowOffset, double highLowOffset,
      out double smaPriceLow, out double smaHighLow)
    {
      smaPriceLow = NA.Val;
      smaHighLow = NA.Val;
      var priceLowResult = _priceLowOffsetTran.TransformRT(new Dictionary<string, DataPoint[]>
      {
        [TransformationKeys.ValueKey] = new[]
          {new DataPoint(tickDateTime, priceLowOffset)}
      });
      var highLowResult = _highLowOffsetTran.TransformRT(new Dictionary<string, DataPoint[]>
      {
        [TransformationKeys.ValueKey] = new[]
          {new DataPoint(tickDateTime, highLowOffset)}
      });

      // Each SMA is fed one point and is expected to return exactly one.
      if (priceLowResult.Length != 1 || highLowResult.Length != 1)
      {
        return false;
      }

      smaPriceLow = priceLowResult.Single().Y.ValueAs<double>();
      smaHighLow = highLowResult.Single().Y.ValueAs<double>();
      return true;
    }
  }
}

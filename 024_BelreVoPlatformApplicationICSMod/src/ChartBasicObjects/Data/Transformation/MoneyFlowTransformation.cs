/*
 * Computes a money-flow ratio tick by tick from paired price and volume series. TransformRT steps
 * through both arrays by index, and TransformDataPoint drops pairs with NA values or mismatched
 * times. CalculateDataPoint keeps the last period plus one price-volume pairs in
 * _cachedPriceVolume and advances by timestamp with _count and _lastProccessedDateTime.
 * CalculateResult compares each cached price with the one before it. It sums price times volume
 * separately for rises and for falls and returns their ratio.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public class MoneyFlowTransformation : IIntradayTransformation {
    private const string PriceKey = "Price";
    private const string VolumeKey = "Volume";
    public const string Id = "Money Flow";
    private readonly int _backwardPeriod;
    private readonly bool _append;
    /// <summary>
    /// Item1 is price and Item2 is volume; the list holds the smaller of _count and _backwardPeriod
    /// + 1 pairs.
    /// </summary>
    private readonly LinkedList<Tuple<double, double>> _cachedPriceVolume;
    private DateTime _lastProccessedDateTime;
    private int _count;

    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Contract.Requires(rtTicksIn.ContainsKey(VolumeKey));
      Contract.Requires(rtTicksIn.ContainsKey(PriceKey));
      Contract.Requires(rtTicksIn != null);
      DataPoint[] vTicks = rtTicksIn[VolumeKey];
      DataPoint[] pTicks = rtTicksIn[PriceKey];

      int length = pTicks.Length;
      // Price and volume ticks are paired by index, so both arrays must be the same length.
      Contract.Assert(vTicks.Length == length);
      var tickList = new List<DataPoint>(length);

      for (int ii = 0; ii < length; ++ii) {
        DataPoint pricePoint = pTicks[ii];
        DataPoint volumePoint = vTicks[ii];
        DataPoint outTick;
        if (TransformDataPoint(pricePoint, volumePoint, out outTick)) {
          tickList.Add(outTick);
        }
      }
      return tickList.ToArray();
    }

    public IIntradayTransformation Copy() {
      return new MoneyFlowTransformation(_backwardPeriod, _append);
    }

    public MoneyFlowTransformation(int backwardPeriod, bool append) {
      //BackwardPeriod need to be a positive number
      Contract.Requires(backwardPeriod > 0);
      _backwardPeriod = backwardPeriod;
      _append = append;
      _cachedPriceVolume = new LinkedList<Tuple<double, double>>();
      _lastProccessedDateTime = (DateTime)NA.Val;
      _count = 0;
    }

    private bool TransformDataPoint(DataPoint pricePoint, DataPoint volumePoint, out DataPoint outTick) {
      outTick = null;
      DateTime volumeDateTime = volumePoint.X.ValueAs<DateTime>();
      DateTime priceDateTime = pricePoint.X.ValueAs<DateTime>();
      if (volumeDateTime == NA.Val || priceDateTime == NA.Val || volumeDateTime != priceDateTime) {
        return false;
        // Let's ignore them. Invalid FQL data.
      }
      double volumeValue = volumePoint.Y.ValueAs<double>();
      double priceValue = pricePoint.Y.ValueAs<double>();
      if (priceValue == NA.Val || volumeValue == NA.Val) {
        return false;
      }
      return CalculateDataPoint(priceDateTime, priceValue, volumeValue, out outTick);
    }

    private bool CalculateDataPoint(DateTime tickDateTime, double priceValue, double volumeValue, out DataPoint outTick) {
      Contract.Requires(tickDateTime != NA.Val);
      Contract.Requires(priceValue != NA.Val);
      Contract.Requires(volumeValue != NA.Val);
      outTick = null;
      bool needPush;
      // New timestamps, or equal ones when _append is set, advance _count. Older ones are dropped,
      // and an equal one without _append replaces the newest pair.
      if (_lastProccessedDateTime < tickDateTime || (_lastProccessedDateTime == tickDateTime && _append)) {
        _count++;
        _lastProccessedDateTime = tickDateTime;
        needPush = true;
      } else if (_lastProccessedDateTime > tickDateTime) {
        return false;
      } else {
        needPush = false;
      }

      if (!needPush)
        _cachedPriceVolume.RemoveLast();
      _cachedPriceVolume.AddLast(new Tuple<double, double>(priceValue, volumeValue));
      // Period + 1 pairs are kept because N price changes need N + 1 prices.
      if ((_count > _backwardPeriod + 1) & (needPush))
        _cachedPriceVolume.RemoveFirst();

      // With period 2, the first two ticks return NA and values start from the third.
      if (_count < _backwardPeriod + 1) {
        outTick = new DataPoint(tickDateTime, NA.NAFromT<double>());
        return true;
      }
      double result = CalculateResult();
      outTick = new DataPoint(tickDateTime, result);
      return true;
    }

    private double CalculateResult() {
      Contract.Requires(_cachedPriceVolume.Count == _backwardPeriod+1);
      LinkedListNode<Tuple<double, double>> currentNode = _cachedPriceVolume.First;
      double posResult = 0;
      double negsResult = 0;
      while (currentNode != null) {
        // The oldest pair has no predecessor and serves only as the base for the first change.
        LinkedListNode<Tuple<double, double>> previousNode = currentNode.Previous;
        if (previousNode == null) {
          currentNode = currentNode.Next;
          continue;
        }
        double total = currentNode.Value.Item1 * currentNode.Value.Item2;
        // Unchanged prices count toward neither sum.
        if (previousNode.Value.Item1 < currentNode.Value.Item1) {
          posResult += total;
        } else if (previousNode.Value.Item1 > currentNode.Value.Item1) {
          negsResult += total;
        }
        currentNode = currentNode.Next;
      }
      double result;
      // Pairs (10, 100), (11, 50), (10.5, 40) give a rise adding 550 to the positive sum and a
      // fall adding 420 to the negative, a ratio of about 1.31. With no falls the negative sum is
      // near zero and NA is returned instead of dividing.
      if (!negsResult.AlmostEqual(0)) {
        result = posResult/negsResult;
      } else {
        result = NA.NAFromT<double>();
      }
      // Result could be NA.NAFromT<double>() warning. 
      return result;
    }
  }
}

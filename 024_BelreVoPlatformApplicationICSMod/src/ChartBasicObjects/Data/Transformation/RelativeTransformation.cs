/*
 * Turns a primary tick series into values relative to a second ticker's series. Primary ticks
 * arrive through TransformRT and relative ticks through SetRelativeValue; each is kept in a
 * time-ordered cache. Until any relative data exists, primary ticks are only buffered and nothing
 * is emitted. When new relative points arrive, the buffered primaries are flushed through
 * TransformPoints. That method pairs each primary tick with the latest relative tick at or before
 * it, and TransformTick combines the two according to the calculation method.
 * CalculateRelativeFactor is a separate static helper that derives an index ratio from the first
 * day the two series share.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    internal class RelativeTransformation : IIntradayTransformation
    {
        private readonly ContextRelativeDate _indexedStartDate;
        private readonly double _indexedValue;
        private readonly RelativeCalculationMethod _calculationMethod;
        private readonly string _relativeTicker;
        private readonly string _parentObjType;
        private readonly string _transFormationBase;

        private List<DataPoint> _relativeCachedPoints; // points stored from the relative dataset
        private List<DataPoint> _primaryCachedPoints; // points stored from the primary dataset
        private readonly double _indexRelativeFactor; //Relative Ticker index factor

        /// <summary>
        /// Matching is exact and case-sensitive; null or any unrecognised mode falls back to
        /// IndexValue, the same as "NORMAL".
        /// </summary>
        public static RelativeCalculationMethod GetRelativeCalculationMethodFromCalcMode(string mode)
        {
            switch (mode)
            {
                case "NORMAL":
                    return RelativeCalculationMethod.IndexValue;
                case "DIVIDE":
                    return RelativeCalculationMethod.Division;
                case "SUBTRACT":
                    return RelativeCalculationMethod.Subtraction;
                default:
                    return RelativeCalculationMethod.IndexValue;
            }
        }

        /// <summary>
        /// Returns rel/prim at the first aligned point of the first calendar day both series share,
        /// scaled by indexValue. Both inputs are assumed to be in ascending time order. Returns
        /// NA.Val if either series has no non-NA point, if the two never share a day, or if the
        /// primary value there is (almost) zero.
        /// </summary>
        public static double CalculateRelativeFactor(IEnumerable<DataPoint> prim, IEnumerable<DataPoint> rel, double indexValue)
        {
            Contract.Requires(prim != null);
            Contract.Requires(rel != null);

            // NA values are dropped first, so alignment only ever lands on points with real
            // values.
            prim = prim.Where(dp => dp.Y.Value != NA.Val);
            rel = rel.Where(dp => dp.Y.Value != NA.Val);

            using (IEnumerator<DataPoint> prim_p = prim.GetEnumerator())
            using (IEnumerator<DataPoint> rel_p = rel.GetEnumerator())
            {
                if (!prim_p.MoveNext() || !rel_p.MoveNext())
                    return NA.Val;

                DataPoint rel_dp = rel_p.Current;
                DataPoint prim_dp = prim_p.Current;

                var rel_dt = rel_dp.X.ValueAs<DateTime>();
                var prim_dt = prim_dp.X.ValueAs<DateTime>();

                // Advances whichever series is on the earlier day until both sit on the same date.
                // Running out of either series means there is no common day.
                while (rel_dt.Date != prim_dt.Date)
                {
                    if (rel_dt.Date > prim_dt.Date)
                    {
                        if (prim_p.MoveNext())
                        {
                            prim_dp = prim_p.Current;
                            prim_dt = prim_dp.X.ValueAs<DateTime>();
                        }
                        else 
                        {
                            return NA.Val;
                        }
                    }
                    else
                    {
                        if (rel_p.MoveNext())
                        {
                            rel_dp = rel_p.Current;
                            rel_dt = rel_dp.X.ValueAs<DateTime>();
                        }
                        else 
                        {
                            return NA.Val;
                        }
                    }
                }

                // Within the shared day, both series are moved toward the later of their two
                // current timestamps. For example, primary at 09:00 and relative at 09:30 make
                // 09:30 the target.
                DateTime latestPoint = rel_dt > prim_dt ? rel_dt : prim_dt;

                AdvanceDatapointToAlignedTimeOrEndOfAligendDay(latestPoint, prim_p, ref prim_dp, ref prim_dt);
                AdvanceDatapointToAlignedTimeOrEndOfAligendDay(latestPoint, rel_p, ref rel_dp, ref rel_dt);

                double rv = rel_dp.Y.ValueAs<double>();
                double pv = prim_dp.Y.ValueAs<double>();

                // A zero index value is replaced with IndexInfo.DefaultIndexValue(), so a caller
                // passing 0 still gets a scaled ratio.
                indexValue = indexValue.AlmostEqual(0)
                                 ? IndexInfo.DefaultIndexValue()
                                 : indexValue;

                double result = NA.Val;
                if (!pv.AlmostEqual(0.0) && prim_dt != NA.Val && rel_dt != NA.Val)
                {
                    result = (rv / pv) * indexValue; ;
                }

                return result;
            }
        }

        /// <summary>
        /// Moves the enumerator forward while the current time is before alignedTime, but never
        /// past the end of that day. The point it stops on is the first one at or after
        /// alignedTime, or the day's last point if none reaches it.
        /// </summary>
        private static void AdvanceDatapointToAlignedTimeOrEndOfAligendDay(DateTime alignedTime, IEnumerator<DataPoint> datapointEnumerator, ref DataPoint factorDataPoint, ref DateTime factorTime)
        {
            DateTime sameDay = alignedTime.Date;
            while (factorTime < alignedTime)
            {
                if (!datapointEnumerator.MoveNext())
                    break;
                // A point from the next day is consumed from the enumerator but not taken, so the
                // previous same-day point stays current.
                if (datapointEnumerator.Current.X.ValueAs<DateTime>().Date != sameDay)
                    break;

                factorDataPoint = datapointEnumerator.Current;
                factorTime = factorDataPoint.X.ValueAs<DateTime>();
            }
        }

        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
            Contract.Requires(rtTicksIn != null);

            DataPoint[] points = rtTicksIn["Value"];

            // An empty batch returns an empty array and leaves both caches untouched.
            if (!points.Any())
            {
                return new DataPoint[0];
            }

            // With no relative data yet, primaries cannot be matched. They are buffered and
            // emitted later by SetRelativeValue, so this call returns nothing.
            if (!_relativeCachedPoints.Any())
            {
                AppendSortedDataIntoSortedList(_primaryCachedPoints, points);
                return new DataPoint[0];
            }

            // Once relative data exists, primaries are transformed directly and are not added to
            // the primary buffer.
            return TransformPoints(points).ToArray();
        }

        public IIntradayTransformation Copy()
        {
            RelativeTransformation copy = new RelativeTransformation(IndexedStartDate, IndexedValue, RelativeTicker, CalculationMethod, ParentObjType, _indexRelativeFactor, TransFormationBase);
            //don't copy cached points, we should use the object's own.
            return copy;
        }

        public ContextRelativeDate IndexedStartDate
        {
            get { return _indexedStartDate; }
        }

        public double IndexedValue
        {
            get { return _indexedValue; }
        }

        public RelativeCalculationMethod CalculationMethod
        {
            get { return _calculationMethod; }
        }

        public string RelativeTicker
        {
            get { return _relativeTicker; }
        }

        public string ParentObjType
        {
            get { return _parentObjType; }
        }

        public string TransFormationBase
        {
            get { return _transFormationBase; }
        }

        /// <summary>
        /// Adds relative ticks to the relative cache. It returns newly transformed points only when
        /// that grew the cache while primaries were buffered; otherwise it returns an empty list.
        /// </summary>
        public IEnumerable<DataPoint> SetRelativeValue(IEnumerable<DataPoint> newRelativeValue)
        {
            Contract.Requires(newRelativeValue != null);
            if (!newRelativeValue.Any())
            { 
                return Enumerable.Empty<DataPoint>().ToList();
            }
            else
            {
                var oldCount = _relativeCachedPoints.Count;

                AppendSortedDataIntoSortedList(_relativeCachedPoints, newRelativeValue);
                //Need to force transformation only if new data has actually been added to _relativeCachedPoints
                if (oldCount < _relativeCachedPoints.Count && _primaryCachedPoints.Any())
                {
                    var oldPrimaryCachedPoints = _primaryCachedPoints;
                    _primaryCachedPoints = new List<DataPoint>();
                    return TransformPoints(oldPrimaryCachedPoints.ToArray());
                }
                else
                {
                    return Enumerable.Empty<DataPoint>().ToList();
                }
            }
        }

        /// <summary>
        /// Appends only points strictly later than the list's current last time, so repeated or
        /// older timestamps are dropped. The threshold is fixed before the loop, so incoming points
        /// are not compared with each other and keep their given order.
        /// </summary>
        private void AppendSortedDataIntoSortedList(List<DataPoint> baseList, IEnumerable<DataPoint> toAppendList)
        {
            Contract.Requires(baseList != null);
            Contract.Requires(toAppendList != null);

            if (!toAppendList.Any())
                return;


            DateTime lastPointTime;
            if (!baseList.Any())
            {
                lastPointTime = NA.Val;
            }
            else
            {
                DataPoint lastDataPoint = baseList.Last();
                lastPointTime = lastDataPoint.X.ValueAs<DateTime>();
            }

            foreach (DataPoint point in toAppendList) 
            {
                if (point.X.ValueAs<DateTime>() > lastPointTime)
                {
                    baseList.Add(point);
                }
            }
        }

        /// <summary>
        /// Both lists must be in ascending time order, because one cursor walks the relative cache
        /// across all primaries. Primaries with NA time or value, or earlier than every cached
        /// relative point, produce no output. The result can therefore be shorter than the input.
        /// </summary>
        private IEnumerable<DataPoint> TransformPoints(DataPoint[] primaryPoints)
        {
            Contract.Requires(primaryPoints != null);
            if (!_relativeCachedPoints.Any() || !primaryPoints.Any())
            {
                return Enumerable.Empty<DataPoint>().ToList();
            }
            else
            {
                List<DataPoint> newTransformedPoints = new List<DataPoint>();
                // The cursor persists across primary points and only moves forward.
                int newestPointUsed = 0;
                for (int i = 0; i < primaryPoints.Length; i++)
                {
                    var primPoint = primaryPoints[i];
                    var stamp = primPoint.X.ValueAs<DateTime>();
                    var value = primPoint.Y.ValueAs<double>();

                    if (value != NA.Val && stamp != NA.Val)
                    {
                        double relativeValue = NA.Val;
                        for (; newestPointUsed < _relativeCachedPoints.Count; newestPointUsed++)
                        {
                            var relPoint = _relativeCachedPoints[newestPointUsed];
                            var relativeStamp = relPoint.X.ValueAs<DateTime>();
                            var relativeTickValue = relPoint.Y.ValueAs<double>();

                            // The cursor stops on the last relative point at or before the primary
                            // time. For relative points at 10:00, 10:05 and 10:10, a primary at
                            // 10:07 uses 10:05, and one at 10:12 uses 10:10.
                            if (relativeStamp <= stamp)
                            {
                                // Is there point closer to our time point? lets keep it
                                if (newestPointUsed >= _relativeCachedPoints.Count - 1 ||
                                    _relativeCachedPoints[newestPointUsed + 1].X.ValueAs<DateTime>() > stamp)
                                {
                                    relativeValue = relativeTickValue;
                                    break;
                                }
                            }
                            else
                            {
                                // The first relative point is already later than this primary, so
                                // it stays unmatched and is skipped.
                                break;
                            }
                        }

                        if (relativeValue != NA.Val)
                        {
                            newTransformedPoints.Add(new DataPoint(stamp, TransformTick(value, relativeValue)));
                        }
                    }
                    else
                    {
                        //If there is no data for primary, you must not transform it for the relative point(nor relative Val).
                    }
                }

                // Relative points before the cursor are dropped, but the last one used is kept.
                // The next batch can then still match against it.
                _relativeCachedPoints = _relativeCachedPoints.GetRange(newestPointUsed, _relativeCachedPoints.Count - newestPointUsed);
                return newTransformedPoints;
            }
        }

        /// <summary>
        /// Returns NA.Val if either input is NA, if a guard fails for the chosen method, or if the
        /// method is not one of the three handled.
        /// </summary>
        private double TransformTick(double primaryData, double relativeData)
        {
            double result = NA.Val;
            if (primaryData != NA.Val && relativeData != NA.Val)
            {
                switch (_calculationMethod)
                {
                    case RelativeCalculationMethod.IndexValue:
                        // IndexValue needs a non-NA factor and indexed value, plus a non-zero
                        // relative value. For example, primary 110, relative 100 and factor 100
                        // give 110.
                        if (_indexRelativeFactor != NA.Val && _indexedValue != NA.Val && !relativeData.AlmostEqual(0))
                        {
                            if (_indexedValue.AlmostEqual(0))
                            {
                                // With an indexed value of zero, the default index value is
                                // subtracted, so the result is an offset from the index base
                                // rather than a level.
                                result = (primaryData / relativeData) * _indexRelativeFactor - IndexInfo.DefaultIndexValue();
                            }
                            else
                            {
                                result = (primaryData / relativeData) * _indexRelativeFactor;
                            }
                        }
                        break;
                    case RelativeCalculationMethod.Division:
                        if (!relativeData.AlmostEqual(0))
                        {
                            result = primaryData / relativeData;
                        }
                        break;
                    case RelativeCalculationMethod.Subtraction:
                        // Subtraction has no guard beyond the NA check, so any pair of real values
                        // yields a result.
                        result = primaryData - relativeData;
                        break;
                }
            }
            return result;
        }

        public RelativeTransformation(ContextRelativeDate indexedStartDate, double indexedValue, string relativeTicker, RelativeCalculationMethod calculationMethod, string objType, double indexRelativeFactor, string transFormationBase)
        {
            Contract.Requires(indexedStartDate != null);
            Contract.Requires(relativeTicker != null);
            Contract.Requires(objType != null);
            Contract.Requires(transFormationBase != null);

            _relativeCachedPoints = new List<DataPoint>();
            _primaryCachedPoints = new List<DataPoint>();
            _indexedStartDate = indexedStartDate;
            _indexedValue = indexedValue;
            _relativeTicker = relativeTicker;
            _calculationMethod = calculationMethod;
            _parentObjType = objType;
            _indexRelativeFactor = indexRelativeFactor;
            _transFormationBase = transFormationBase;
        }

        /// <summary>
        /// Builds a new instance in which each argument left null keeps the current setting. The
        /// new instance starts with empty caches, so no buffered primaries or relative ticks carry
        /// over.
        /// </summary>
        public RelativeTransformation With(ContextRelativeDate indexedStartDate = null, Double? indexedValue = null, String relativeTicker = null, RelativeCalculationMethod? calculationMethod = null, String parentObjType = null, Double? indexRelativeFactor = null, String transFormationBase = null)
        {
            return new RelativeTransformation(
                indexedStartDate ?? IndexedStartDate,
                indexedValue.GetValueOrDefault(IndexedValue),
                relativeTicker ?? RelativeTicker,
                calculationMethod.GetValueOrDefault(CalculationMethod),
                parentObjType ?? ParentObjType,
                indexRelativeFactor.GetValueOrDefault(_indexRelativeFactor),
                transFormationBase: transFormationBase ?? TransFormationBase);
        }
    }
}

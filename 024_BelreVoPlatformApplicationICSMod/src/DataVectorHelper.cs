/*
 * Static helpers for chart data vectors: they convert IComparable lists to typed lists, map CLR
 * types to DataType, find the first or last value that is not NA, and pair X and Y sequences into
 * DataPoints. The conversion methods follow a try pattern: a null input returns false with a null
 * output instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model
{
    public static class DataVectorHelper
    {
        #region Conversion

        public static bool ConvertToStringVector(IList<IComparable> input, out IList<string> output)
        {
            output = null;

            if (null == input)
                return false;

            // Each element goes through NaConvert, and the result is a new list with the same
            // length as the input.
            output = input.Select(o => NaConvert.Convert<string>(o)).ToList();

            return true;
        }

        public static bool ConvertToIntVector(IList<IComparable> input, out IList<int> output)
        {
            output = null;

            if (null == input)
                return false;

            output = input.Select(o => NaConvert.Convert<int>(o)).ToList();

            return true;
        }

        public static bool ConvertToDoubleVector(IList<IComparable> input, out IList<double> output)
        {
            output = null;

            if (null == input)
                return false;

            output = input.Select(o => NaConvert.Convert<double>(o)).ToList();

            return true;
        }

        public static bool ConvertToFloatVector(IList<IComparable> input, out IList<float> output)
        {
            output = null;

            if (null == input)
                return false;

            output = input.Select(o => NaConvert.Convert<float>(o)).ToList();

            return true;
        }

        #endregion

        #region Misc Methods

        public static Type GetType(IEnumerable<object> list)
        {
            // Returns the runtime type of the first element only, or null for an empty sequence;
            // the sequence is enumerated twice.
            return list.Any() ? list.First().GetType() : null;
        }

        /// <summary>
        /// A null or unlisted type, such as decimal, maps to DataType.None.
        /// </summary>
        public static DataType TranslateTypeIntoDataType(Type objectType)
        {
            if (objectType == typeof (double) || objectType == typeof (float))
            {
                return DataType.Float;
            }

            if (objectType == typeof (int) || objectType == typeof (long))
            {
                return DataType.Int;
            }

            if (objectType == typeof (string))
            {
                return DataType.String;
            }

            return DataType.None;
        }

        /// <summary>
        ///     Convenience method used to tell if there is any data to plot at all, we don't
        ///     plot if the lists are empty or all NA
        /// </summary>
        public static bool IsNaList(this IEnumerable<object> list)
        {
            Contract.Requires(list != null);
            // Any() is needed because All alone returns true for an empty sequence.
            return list.Any() && list.All(o => NA.Val == o);
        }

        public static bool TryGetValue(IList<DataPoint> dv, int index, out DataPoint val)
        {
            val = null;

            // The bounds check turns an out-of-range index into false with val null, instead of an
            // exception.
            if (index < 0 || index >= dv.Count)
                return false;

            try
            {
                val = dv[index];
            }
            catch (Exception e)
            {
                // An indexer failure is logged as a warning and reported as false, leaving val
                // null.
                AtlasLogger.Warn("Could not get value", e);
                return false;
            }

            return true;
        }

        public static float GetFirstNonNAValue(IList<object> list)
        {
            // Items are tested in the order float, double, long, int, string; items of any other
            // type, including null, are skipped.
            foreach (object item in list)
            {
                if (item is float && (float) item != NA.Val)
                {
                    return (float) item;
                }
                if (item is double && (double) item != NA.Val)
                {
                    return (float) (double) item;
                }
                if (item is long && (long) item != NA.Val)
                {
                    return (long) item;
                }
                if (item is int && (int) item != NA.Val)
                {
                    return (int) item;
                }
                // A non-NA string ends the scan either way. It is parsed with the invariant
                // culture, and if that fails NA is returned without looking further; for example,
                // ["abc", 3.0] gives NA.
                if (item is string && (string) item != NA.Val)
                {
                    float value;

                    if (float.TryParse(((string) item), NumberStyles.Float, CultureInfo.InvariantCulture, out value))
                        return value;

                    AtlasLogger.Info("Tried to parse non-numerical string: " + item);
                    return (float) NA.Val;
                }
            }

            return (float) NA.Val;
        }

        public static float GetLastNonNAValue(IList<object> list)
        {
            // Reverse copies the items into a new list, so the caller's list is not reordered.
            return GetFirstNonNAValue(list.Reverse().ToList());
        }

        public static IEnumerable<DataPoint> GetDataPointList(IEnumerable<ResultData> x, IEnumerable<ResultData> y, bool removeNa = false)
        {
            // Zip stops at the shorter sequence, so 3 X values and 2 Y values give 2 points. The
            // result is lazy, so points are built again on each enumeration.
            IEnumerable<DataPoint> points = x.Zip(y, (xo, yo) => new DataPoint(xo, yo));

            if (removeNa)
            {
                // A point is dropped when either coordinate is NA.
                points = points.Where(dp => dp.X.Value != NA.Val && dp.Y.Value != NA.Val);
            }

            return points;
        }

        public static IEnumerable<DataPoint> GetDataPointList(IEnumerable<object> x, IEnumerable<object> y, bool removeNa = false)
        {
            // Same pairing as the ResultData overload, but takes raw objects for both coordinates.
            IEnumerable<DataPoint> points = x.Zip(y, (xo, yo) => new DataPoint(xo, yo));

            if (removeNa)
            {
                points = points.Where(dp => dp.X.Value != NA.Val && dp.Y.Value != NA.Val);
            }

            return points;
        }

        #endregion
    }
}

using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    /// <summary>
    /// Caches data points per key and extracts the data points that are supported by all collections
    /// for the same x values.
    /// </summary>
    public class DataPointsCache
    {
        #region Private members

        /// <summary>
        /// Contains the key-dataPoints mapping.
        /// </summary>
        private readonly Dictionary<string, DataPointList> _dictionary;

        /// <summary>
        /// Stores the key to the primary data point. It corresponds to what gets fetched from the services instead of a transformed value.
        /// </summary>
        private readonly string _primaryKey;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="DataPointsCache"/> class.
        /// </summary>
        /// <param name="keys">An enumeration of the keys to disambiguate each collection of data. The <b>first</b> key is the primary collection for this class.</param>
        public DataPointsCache(IEnumerable<string> keys)
        {
            // The keys are enumerated twice (the loop and First), so a lazy sequence must yield
            // the same first key both times. A duplicate key makes Add throw.
            Contract.Requires(keys != null);
            Contract.Requires(keys.Any());

            _dictionary = new Dictionary<string, DataPointList>();
            foreach (string key in keys)
            {
                _dictionary.Add(key, new DataPointList());
            }

            _primaryKey = keys.First();
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Adds the given points to the cache/list.
        /// </summary>
        /// <param name="key">The key to access the targeted Data Point List.</param>
        /// <param name="data">The point collection to be added.</param>
        public void AddDataPoints(string key, IEnumerable<DataPoint> data)
        {
            Contract.Requires(!String.IsNullOrEmpty(key));
            Contract.Requires(data != null);
            Contract.Assert(_dictionary.ContainsKey(key));

            _dictionary[key].AddPoints(data);
        }

        /// <summary>
        /// Tries to get all of the DataPoints with the same xValues.
        /// </summary>
        /// <param name="dataPoints">The data points.</param>
        /// <returns>True if data points were found; otherwise, False.</returns>
        public bool TryGetDataPoints(out Dictionary<string,DataPoint[]> dataPoints)
        {
            dataPoints = new Dictionary<String, DataPoint[]>();

            // stores the maximum of the first x values
            XValueCount firstXValue = null;

            // stores the minimum of the last x values
            XValueCount lastXValue = null;

            // construct list of first X values
            foreach (KeyValuePair<string, DataPointList> entry in _dictionary)
            {
                DataPointList list = entry.Value;
                XValueCount first = list.FirstX;
                XValueCount last = list.LastX;

                // A series that is empty or holds only N/A x values has no common range, so
                // nothing is returned and no series is trimmed.
                if (first == null || last == null)
                {
                    return false;
                }

                // Keeps the latest first x across all series, because earlier x values are not
                // covered by every series. When two series start on the same x, it keeps the
                // smaller run of that x.
                if (firstXValue == null || first.CompareTo(firstXValue, -1) > 0)
                {
                    firstXValue = first;
                }

                // Keeps the earliest last x across all series, with the smaller run on a tie. For
                // example, lasts of 10 (3 points) and 10 (2 points) give 10 with count 2.
                if (lastXValue == null || last.CompareTo(lastXValue, 1) < 0)
                {
                    lastXValue = last;
                }
            }

            // Are these x Values invalid? (Should never happen, but just to be safe.)
            if (firstXValue == null || lastXValue == null || firstXValue.XValue.Value.CompareTo(lastXValue.XValue.Value) > 0)
            {
                return false;
            }

            // Extract Primary List Data points
            List<DataPoint> primaryPoints = _dictionary[_primaryKey].ExtractDataPointsBetween(firstXValue, lastXValue);

            // extract all data to be ready for processing
            foreach (KeyValuePair<string, DataPointList> entry in _dictionary)
            {
                // Keep primary list data points unchanged
                if (entry.Key == _primaryKey)
                {
                    dataPoints.Add(entry.Key, primaryPoints.ToArray());
                    continue;
                }

                // Map all transformed data points back to the primary ones
                List<DataPoint> list = entry.Value.ExtractDataPointsMappingTo(primaryPoints);
                dataPoints.Add(entry.Key, list.ToArray());
            }

            // All good!
            return true;
        }
        #endregion

        #region Helper classes

        /// <summary>
        /// Tracks an x-Value and the number of times it appears
        /// </summary>
        private class XValueCount
        {
            #region Fields

            public readonly ResultData XValue;
            public readonly int Count;

            #endregion

            #region Constructor

            public XValueCount(ResultData xValue, int count)
            {
                Contract.Requires(count > 0);

                XValue = xValue;
                Count = count;
            }

            #endregion

            #region Methods

            /// <summary>
            /// Compares this object with the other one. The x values are compared first, the counts only if the x values are equal.
            /// </summary>
            /// <param name="other">The other.</param>
            /// <param name="factor">If equal, this defines whether the lower or the higher count ranks first.</param>
            /// <returns></returns>
            public int CompareTo(XValueCount other, int factor)
            {
                Contract.Requires(other != null);

                int compareX = XValue.Value.CompareTo(other.XValue.Value);
                if (compareX != 0)
                {
                    return compareX;
                }
                // Only reached when the x values are equal. A factor of -1 ranks the lower count
                // higher, so the first-value search keeps the smallest run. A factor of 1 ranks
                // the higher count lower, so the last-value search also keeps the smallest run.
                return checked(Count.CompareTo(other.Count) * factor);
            }

            #endregion
        }

        /// <summary>
        /// Sorted list of DataPoints with the same xValue.
        /// This only allows it to be prepopulated and reduced in size.
        /// </summary>
        private class DataPointList
        {
            #region Private fields

            private readonly List<DataPoint> _points;

            #endregion

            #region Constructor

            public DataPointList()
            {
                _points = new List<DataPoint>();
            }

            #endregion

            #region Public properties

            /// <summary>
            /// Returns the x-value count of the first data point, skipping all N/As
            /// </summary>
            public XValueCount FirstX
            {
                get { return FirstXValueCount(_points); }
            }

            /// <summary>
            /// Returns the x-value count of the last data point, skipping all N/As
            /// </summary>
            public XValueCount LastX
            {
                get
                {
                    // we cannot use Enumerable.Reverse because we will reuse this list AFTER having accessed the "last" value.
                    List<DataPoint> invert = _points.ToList();
                    invert.Reverse();
                    return FirstXValueCount(invert);
                }
            }

            #endregion

            #region Methods

            /// <summary>
            /// Skips all N/A data points and retrieves the x-value count of the first data point that has a valid x Value.
            /// </summary>
            /// <param name="dataPoints">The list of data points.</param>
            /// <returns>The x value that can be used to target all data point in this collection at this point in time.</returns>
            private static XValueCount FirstXValueCount(List<DataPoint> dataPoints)
            {
                // xValue
                ResultData xValue = ResultData.NaData;
                int count = 0;

                foreach (DataPoint point in dataPoints)
                {
                    // first, skip all NA values
                    if (point.X.Value == NA.Val)
                    {
                        continue;
                    }

                    // stores the x value from the first status we find
                    if (xValue.Value == NA.Val)
                    {
                        xValue = point.X;
                    }

                    // check if this x value is the xValue we found in the first place, or we are done here.
                    if (!xValue.Value.Equals(point.X.Value))
                    {
                        break;
                    }

                    count++;
                }

                if (count == 0 || xValue == ResultData.NaData)
                {
                    return null;
                }

                return new XValueCount(xValue, count);
            }

            /// <summary>
            /// Adds the given points to the Data Point List.
            /// </summary>
            /// <param name="points">The points to add.</param>
            public void AddPoints(IEnumerable<DataPoint> points)
            {
                Contract.Requires(points != null);

                _points.AddRange(points);
            }

            /// <summary>
            /// Extracts all of the Data Points between the two specified x values bot repsecting the maximal number of contact y Values per x point supports for each
            /// time series. The union of all first N data points are collected in the list to be returned. Approach fails if an XValue is repeated after a different
            /// xValue has been encountered.
            /// </summary>
            /// <param name="first">The first x value we are interested in.</param>
            /// <param name="last">The last x value we are interested in.</param>
            /// <returns>All of the found fully supported data points.</returns>
            public List<DataPoint> ExtractDataPointsBetween(XValueCount first, XValueCount last)
            {
                Contract.Requires(first.XValue.Value.CompareTo(last.XValue.Value) <= 0);

                List<DataPoint> dataPoints;

                // When the common range is a single x value, only as many points are taken as both
                // ends support.
                if (first.XValue == last.XValue)
                {
                    dataPoints = ExtractDataPointsWith(first.XValue, Math.Min(first.Count, last.Count));
                }
                else
                {
                    // construct list of x value and data points to be picked up
                    dataPoints = new List<DataPoint>();
                    int i = 0;
                    List<DataPoint> firstListPoints = new List<DataPoint>();

                    bool hasSeenFirstValue = false;

                    for (; i < _points.Count; i++)
                    {
                        DataPoint point = _points[i];
                        ResultData x = point.X;

                        if (x.Value == NA.Val)
                        {
                            continue; // NA values don't count
                        }
                        
                        if (x.Value.Equals(first.XValue.Value))
                        {
                            hasSeenFirstValue = true;
                            firstListPoints.Add(point);
                        }
                        else if (hasSeenFirstValue && !x.Value.Equals(first.XValue.Value)) 
                        {
                            // Takes the last first.Count points of the first x value. For example,
                            // with five points at x=3 and first.Count 2, the last two are kept.
                            dataPoints.AddRange(firstListPoints.GetRange(Math.Max(0, firstListPoints.Count - first.Count), Math.Min(first.Count, firstListPoints.Count)));
                            //done trying with the first value.
                            break;
                        }
                        else if (x.Value.CompareTo(first.XValue.Value) > 0)
                        {
                            break;
                        }
                    }

                    bool hasPassedFirst = false;
                    int skippedCounter = 0;
                    for (; i < _points.Count; i++)
                    {
                        DataPoint point = _points[i];
                        ResultData x = point.X;

                        if (x.Value == NA.Val)
                        {
                            continue; // NA values don't count
                        }

                        // Once the last x value has been reached, any different x after it ends
                        // the range, as does any x beyond the last x value.
                        if ((hasPassedFirst && !x.Value.Equals(last.XValue.Value)) || x.Value.CompareTo(last.XValue.Value) > 0)
                        {
                            break; // this means, we have found more data points with the right last x Value and more. Therefore we should not add them.
                        }

                        if (x.Value.Equals(last.XValue.Value))
                        {
                            hasPassedFirst = true;
                            skippedCounter++;
                        }

                        // Stops after last.Count points at the last x value, so runs longer than
                        // the other series support are left in the list for a later call.
                        if (skippedCounter > last.Count)
                        {
                            break;
                        }

                        dataPoints.Add(point);
                    }

                    // remove unnecessary data points
                    _points.RemoveRange(0, i);
                }

                return dataPoints;
            }

            /// <summary>
            /// Removes all data points until the first can be mapped to the originalList. 
            /// In other words, all data points that can be left off in the original list are removed. 
            /// This means all fully supported data points in the original list need to be included in this list.
            /// </summary>
            /// <param name="originalList">The original list.</param>
            /// <returns></returns>
            public List<DataPoint> ExtractDataPointsMappingTo(List<DataPoint> originalList)
            {
                List<DataPoint> dataPoints = new List<DataPoint>(originalList.Count);
                int start = 0;
                int firstOriginalListPointIndex = 0;

                // process each point to be mapped and find a point that is equal or bigger in x Value
                foreach (DataPoint originalListPoint in originalList)
                {
                    DataPoint remappedPoint = null;
                    ResultData x = originalListPoint.X;

                    // move subsequently through the _point list to find first point that has an x value that is equal to or bigger than the one from the originalList.
                    for (; start < _points.Count; start++)
                    {
                        DataPoint point = _points[start];
                        ResultData remappedX = point.X;

                        // case equal
                        if (remappedX.Value.Equals(x.Value))
                        {
                            remappedPoint = point;
                            // Steps past the matched point so that an original point repeating the
                            // same x maps to the next point, not to this one again.
                            start++; // increment to not lose a point
                            firstOriginalListPointIndex = start;
                            break;
                        }

                        // case smaller
                        if (remappedX.Value.CompareTo(x.Value) < 0)
                        {
                            firstOriginalListPointIndex = start;
                            continue;
                        }

                        // case bigger
                        firstOriginalListPointIndex = start;
                        break;
                    }

                    if (remappedPoint == null)
                    {
                        // no point with an equal x-value was found. However, the current point has to be supported and needs to be added.
                        dataPoints.Add(new DataPoint(x, NaConvert.ChangeType(NA.Val, originalListPoint.Y.Value.GetType())));
                        continue;
                    }

                    // remap point that has an equal x-value.
                    dataPoints.Add(remappedPoint);
                }

                // finally, remove all of the points that aren't fully supported
                _points.RemoveRange(0, firstOriginalListPointIndex);

                return dataPoints;
            }

            private List<DataPoint> ExtractDataPointsWith(ResultData xValue, int count)
            {
                Contract.Requires(count > 0);

                // construct list of x value and data points to be picked up
                List<DataPoint> dataPoints = new List<DataPoint>(count);

                for (int i = 0; i < _points.Count; i++)
                {
                    DataPoint point = _points[i];

                    // Compares the ResultData instances with ==, unlike the Value comparisons used
                    // elsewhere.
                    if (point.X == xValue)
                    {
                        dataPoints.Add(point);
                    }

                    // check if we have finished early
                    if (dataPoints.Count >= count)
                    {
                        // remove unnecessary data points
                        _points.RemoveRange(0, i + 1);
                        break;
                    }
                }

                return dataPoints;
            }

            #endregion
        }

        #endregion
    }
}

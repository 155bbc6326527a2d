/*
 * Returns the highest point and, when the period is greater than one, the lowest point from a set
 * of keyed intraday points.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Util;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Infrastructure.Statistics
{
    public class IntradayStatistics
    {
        public static IEnumerable<DataPoint> GetRange(IEnumerable<KeyValuePair<string, DataPoint>> intradayPoints, int pitPeriod)
        {
            // The input is materialized once, unless it already is an array, so it can be tested
            // and then iterated without enumerating the source twice.
            var kvPoints = intradayPoints as KeyValuePair<string, DataPoint>[] ?? intradayPoints.ToArray();
            // Empty input yields nothing at all.
            if (kvPoints.Any())
            {
                DataPoint temp;
                var high = kvPoints.First().Value;
                var low = high;
                foreach (var point in kvPoints)
                {
                    temp = point.Value;
                    var tempVal = temp.Y;
                    if (double.IsNaN(tempVal)) { continue; }
                    // A point dated the same as the current high, by DateComparer, is skipped for
                    // both the high and the low.
                    if (new DateComparer().Equals(temp.DataDate, high.DataDate)) { continue; }
                    if (tempVal > high.Y) { high = temp; }
                    if (tempVal < low.Y) { low = temp; }
                }
                yield return high;
                // With pitPeriod 1 only the high is returned. With 2 or more, the high comes first
                // and then the low.
                if(pitPeriod > 1)
                    yield return low;
            }
        }
    }
}

using System.Linq;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    /// <summary>
    /// Running mean over a price series. The stored base value holds the sum of every valid point
    /// before the current one, and _lastPoint holds the current point, so a new point can replace
    /// the current one without being counted twice.
    /// </summary>
    public class Average : CalculationBase
    {
        public const string Id = "Average";

        private double GetRunningSum()
        {
            return BaseValue.ValueAs<double>();
        }
        private void SetRunningSum(double value)
        {
            SetBaseValue(ResultData.Create(value, false, false));
        }
        private ResultData _lastPoint = ResultData<double>.Create(0, false, false);

        private int runningSumCount = 0;

        public override void SetBaseValues(System.Collections.Generic.IEnumerable<ResultData> baseValue)
        {
            Contract.Requires(null != baseValue);

            // Reset running data
            runningSumCount = 0;

            double sum = 0;
            // ignore the last point of reversed item, since it is the current point
            foreach (ResultData item in baseValue.Reverse().Skip(1))
            {
                // iterate all data points to compute running avg
                double itemvalue = item.ValueAs<double>();
                if (itemvalue != NA.Val)
                {
                    runningSumCount++;
                    sum += itemvalue;
                }
            }

            // A missing or NA last point leaves no current point, so nothing extra is counted.
            if (baseValue.LastOrDefault() != null && baseValue.LastOrDefault().ValueAs<double>() != NA.Val)
            {
                _lastPoint = baseValue.LastOrDefault();
            }
            else
            {
                _lastPoint = null;
            }

            // store the running sum
            SetRunningSum(sum);
        }

        protected override ResultData CalculateSinglePointOfData(ResultData dataPoint)
        {
            if (dataPoint.ValueAs<double>() != NA.Val)
            {
                // Only a point that opens a new bin folds the previous current point into the sum.
                // Otherwise the point is an update of the same bin and only replaces _lastPoint.
                if (dataPoint.CreatedNewBin && _lastPoint != null)
                {
                    // only add single point of data if it is not missing
                    // and if it is at a date larger than the current date
                    runningSumCount++;
                    BaseValue = dataPoint.With(GetRunningSum() + _lastPoint.ValueAs<double>());
                }
                _lastPoint = dataPoint;
            }
            // The +1 counts _lastPoint, if there is one. Example: sum 6, count 2, last 6 gives
            // 12 / 3 = 4. An NA point leaves the sum untouched and still returns the current average.
            int count = runningSumCount + (_lastPoint != null ? 1 : 0);
            var value = count == 0 ? NA.Val : (BaseValue.ValueAs<double>() + (_lastPoint?.ValueAs<double>() ?? 0)) / count;

            // calculate new value with running sum and store data with running sum
            return dataPoint.With(value);
        }
    }
}

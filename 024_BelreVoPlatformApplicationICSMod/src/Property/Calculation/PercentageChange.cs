/*
 * Returns the change from the base in percent: base 50 and value 60 give 100 * 10 / 50 = 20. A
 * base almost equal to zero, or an NA value, returns NA.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class PercentageChange : CalculationBase
    {
        public const string Id = "PercentageChange";

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            double baseValue = BaseValue.ValueAs<double>();
            if (baseValue.AlmostEqual(0) || data.Value == NA.Val)
            {
                return data.With(ResultData.NaData.Value);
            }
            return data.With(100.0 * (data.ValueAs<double>() - baseValue) / baseValue);
        }
    }
}

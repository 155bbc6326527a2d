using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class TotalReturn : CalculationBase
    {
        public const string Id = "TotalReturn";

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            // Returns 100 * (value * base - 1). Example: value 0.5 and base 2.2 gives 10. A base
            // of zero or NA, or an NA value, returns NA.
            var baseValue = BaseValue.ValueAs<double>();
            if (baseValue.AlmostEqual(0) || baseValue == NA.Val || data.Value == NA.Val)
            {
                return data.With(ResultData.NaData.Value);
            }
            return data.With(100 * (data.ValueAs<double>() * baseValue - 1));
        }

    }
}

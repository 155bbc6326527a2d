/*
 * Tracks the running maximum: each non-NA point larger than the base, or any point when the base
 * value is NA, becomes the new base. Example: base 5 and points 3, 7, 4 give 5, 7, 7.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class Max : CalculationBase
    {
        public const string Id = "Max";

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            double value = data.ValueAs<double>();
            if (value != NA.Val)
            {
                double maxValue = BaseValue.ValueAs<double>();
                if (maxValue == NA.Val)
                {
                    SetBaseValue(data);
                }
                else if (value > maxValue)
                {
                    SetBaseValue(data);
                }
            }
            return data.With(BaseValue.Value);
        }
    }
}

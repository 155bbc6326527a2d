/*
 * Tracks the running minimum: each non-NA point smaller than the base, or any point when the base
 * value is NA, becomes the new base. Example: base 5 and points 7, 3, 4 give 5, 3, 3.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class Min : CalculationBase
    {
        public const string Id = "Min";

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            double value = data.ValueAs<double>();
            if (value != NA.Val)
            {
                double minValue = BaseValue.ValueAs<double>();
                if (minValue == NA.Val)
                {
                    SetBaseValue(data);
                }
                else if (value < minValue)
                {
                    SetBaseValue(data);
                }
            }

            return data.With(BaseValue.Value);
        }
    }
}

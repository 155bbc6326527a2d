/*
 * Returns each value minus the base, so base 10 and value 13 give 3.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class Subtraction : CalculationBase
    {
        public const string Id = "Subtraction";

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            return data.With(data.ValueAs<double>() - BaseValue.ValueAs<double>());
        }
    }
}

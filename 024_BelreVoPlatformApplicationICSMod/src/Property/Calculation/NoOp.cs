/*
 * Returns each point unchanged, so CalculateData yields the last point of the series.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public class NoOp : CalculationBase
    {
        public const string Id = "NoOp";

        #region Constructors
        public NoOp()
        {
            // A base of 0.0 lets CalculateData run even when SetBaseValues is never called.
            SetBaseValue(ResultData.Create(0.0));
        }
        #endregion

        protected override ResultData CalculateSinglePointOfData(ResultData data)
        {
            return data;
        }
    }
}

/*
 * Base for stateful calculations over a series of ResultData. SetBaseValues sets the reference
 * value, and CalculateData then runs CalculateSinglePointOfData on each point in order and returns
 * the last result.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public abstract class CalculationBase
    {
        private ResultData _baseValue;
        protected ResultData BaseValue
        {
            get { return _baseValue; }
            set { _baseValue = value; }
        }

        protected void SetBaseValue(ResultData value)
        {
            _baseValue = value;
        }

        public virtual void SetBaseValues(IEnumerable<ResultData> baseValue)
        {
            Contract.Requires(null != baseValue);

            // The first point whose value is not NA becomes the base; if every value is NA, or the
            // sequence is empty, the base is null.
            SetBaseValue(baseValue.FirstOrDefault(v => v.Value != NA.Val));
        }

        public ResultData CalculateData(IEnumerable<ResultData> data)
        {
            Contract.Requires(null != data);
            Contract.Ensures(Contract.Result<ResultData>() != null);
            // A null base gives NaData. Otherwise LastOrDefault runs through every point in turn,
            // which matters for subclasses that change the base per point, and an empty series
            // gives NaData.
            return data == null || null == BaseValue
                ? ResultData.NaData
                : data.Select(CalculateSinglePointOfData).LastOrDefault() ?? ResultData.NaData;
        }

        protected abstract ResultData CalculateSinglePointOfData(ResultData data);
    }
}

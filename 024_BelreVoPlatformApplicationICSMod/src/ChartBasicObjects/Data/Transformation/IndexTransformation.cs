namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using BelreVo.Platform.Application.ICS.Utilities;
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;


    // IndexTransformation Class implements a transformation that applies in some given series, in order to transform the absolute values
    // in the series into Index Values.  The difference between this Transformation and the Relative Transformation is that in this case
    // the series that we apply the transform to doens't need to have a common index value between the index and the series. (example: MSFT/FQL/01.03.2013 to DAILY:01.03.2013)
    // While on the relative series, the and index value is necessary to allow the relative fileds make sense (ex.: MSFT / SPX / 01.03.2013)
    internal class IndexTransformation : IIntradayTransformation
    {
        private readonly ContextRelativeDate _indexStartDate;
        private readonly string _parentObjType;
        private readonly double _indexValue;
        private readonly double _indexRelativeFactor;

        // Method receives a DataPoint[] and returns a DataPoint[] where all the points are redefined as Index relative points. 
        // This methodology: 1 - Identify the size of the array that shall have all its points transformed. 2 - Apply transformation in all points
        public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
        {
                Contract.Requires(rtTicksIn != null);

                DataPoint[] ticks = rtTicksIn["Value"]; //Extracting points from input array
                DataPoint[] results = new DataPoint[ticks.Length]; //Creating array that is going to be returned

               //Applying method TransformRealTimeTick to all points in array, and then returning them in the results array
                for (int index = 0; index < ticks.Length; index++)
                {
                        results[index] = TransformRealTimeTick(ticks[index]);
                }

                return results;
        }

        public IIntradayTransformation Copy()
        {
            return new IndexTransformation(this.IndexValue, this.IndexStartDate, this.ParentObjectType, this._indexRelativeFactor);
        }

        // Public Read-Only parameters
        public double IndexValue
        {
            get
            {
                return this._indexValue;
            }
        }

        public ContextRelativeDate IndexStartDate
        {
            get
            {
                return this._indexStartDate;
            }
        }

        public string ParentObjectType
        {
            get
            {
                return this._parentObjType;
            }
        }

        // Method receives a generic DataPoint and returns an Transformed Index Value DataPoint
        private DataPoint TransformRealTimeTick(DataPoint tick)
        {
            // If incoming tick has a value that cannot be calculated (as NA or Factor Incopatible with Index), method exits earlier, without spending time with calculation
            if (tick.Y.Value == NA.Val || this._indexRelativeFactor == NA.Val || this._indexValue == NA.Val)
            {
                return new DataPoint(tick.X, NA.NAFromType(tick.Y.Value.GetType()));
            }

             if (tick.Y.Value is double || tick.Y.Value is long || tick.Y.Value is int || tick.Y.Value is float)
            {
                 double value = tick.Y.ValueAs<double>();
                 
                 // An index value of zero gives a change-from-base result: e.g. value 105, factor
                 // 1 gives 5; otherwise value 105 and factor 2 give 210.
                 double transformedValue = this._indexValue.AlmostEqual(0.0f) ? value * this._indexRelativeFactor - 100 : value * this._indexRelativeFactor;

                return new DataPoint(tick.X.Value, transformedValue);
            }
            else if (tick.Y.Value is string)
            {
                // String values are passed through untransformed.
                return tick;
            }
            else
             {
                 // Any other value type is rejected rather than converted.
                 throw new System.IO.InvalidDataException("Unexpected Realtime tick data type");
            }
             }

        public IndexTransformation(
            double indexValue,
            ContextRelativeDate indexStartDate,
            string parentObjectType,
            double indexFactor)
        {
            Contract.Requires(indexStartDate != null);
            Contract.Requires(parentObjectType != null);
            this._indexValue = indexValue;
            this._indexStartDate = indexStartDate;
            this._parentObjType = parentObjectType;
            this._indexRelativeFactor = indexFactor;
        }

        /// <summary>
        /// Returns a new instance; null arguments keep this instance's values, so a field cannot be
        /// cleared to null this way.
        /// </summary>
        public IndexTransformation With(
      double? indexValue = null,
      ContextRelativeDate indexStartDate = null,
      string parentObjectTyp = null,
      double? indexFactor = null)
        {
            return new IndexTransformation(
            indexValue ?? this._indexValue,
            indexStartDate ?? this._indexStartDate,
            parentObjectTyp ?? this._parentObjType,
            indexFactor ?? this._indexRelativeFactor);
        }
    }
}

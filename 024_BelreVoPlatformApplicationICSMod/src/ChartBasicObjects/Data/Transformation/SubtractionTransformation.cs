using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
  /// <summary>
  ///   Implements the Subtraction transformer.
  /// </summary>
  public class SubtractionTransformation : IIntradayTransformation
  {
    /// <summary>
    ///   The identifier of this Subtraction transformer.
    /// </summary>
    public const string Id = "Subtraction";

    /// <summary>
    /// Input dictionary keys; the result is Value1 minus Value2.
    /// </summary>
    private const string Value1Key = "Value1";
    private const string Value2Key = "Value2";

    /// <summary>
    ///   Calculate subtraction with real time value from multiple real time sources
    /// </summary>
    /// <param name="rtTicksIn"> Information of Value1Key and Value2Key </param>
    /// <returns></returns>
    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn)
    {
      Contract.Requires(rtTicksIn.ContainsKey(Value1Key));
      Contract.Requires(rtTicksIn.ContainsKey(Value2Key));
      Contract.Requires(rtTicksIn != null);


      var value1List = rtTicksIn[Value1Key];
      var value2List = rtTicksIn[Value2Key];
      var length = value1List.Length;
      // The two series are paired by index and must have equal length.
      Contract.Assert(length == value2List.Length);
      var result = new DataPoint[length];
      for (var index = 0; index < length; ++index)
      {
        // Unlike the other transformations, every input index yields an output point, so the
        // result length matches the input.
        result[index] = CalculateDataPoint(value1List[index], value2List[index]);
      }

      return result;
    }

    /// <summary>
    ///   Copy transformation
    /// </summary>
    /// <returns> A new transformation </returns>
    public IIntradayTransformation Copy()
    {
      return new SubtractionTransformation();
    }

    /// <summary>
    ///   Implements the calculation of Subtraction.
    /// </summary>
    /// <param name="value1"> Value1 input </param>
    /// <param name="value2"> Value2 input </param>
    /// <returns></returns>
    private DataPoint CalculateDataPoint(DataPoint value1, DataPoint value2)
    {
      // A point whose timestamps differ gets NA for both X and Y, typed like value1.
      if (!value1.X.Value.Equals(value2.X.Value))
      {
        return new DataPoint(NA.NAFromType(value1.X.Value.GetType()), NA.NAFromType(value1.Y.Value.GetType()));
      }

      // use the NA value to check whether is null
      var v1 = value1.Y.ValueAs<double>();
      var v2 = value2.Y.ValueAs<double>();

      // The difference is converted back to value1's Y type, and NA is returned if either value is
      // NA.
      return v1 == NA.Val || v2 == NA.Val
        ? new DataPoint(value1.X, NA.NAFromType(value1.Y.Value.GetType()))
        : new DataPoint(value1.X, NaConvert.ChangeType(v1 - v2, value1.Y.Value.GetType()));
    }
  }
}

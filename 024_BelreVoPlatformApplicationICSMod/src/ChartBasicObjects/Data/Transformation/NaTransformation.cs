/*
 * Returns a single NA data point for any non-null input, ignoring its contents; it keeps no state,
 * so Copy just builds another instance.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using ResultData = BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.ResultData;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public class NaTransformation : IIntradayTransformation {
    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Contract.Requires(rtTicksIn != null);
      return new[] {new DataPoint(ResultData.NaData, ResultData.NaData)};
    }

    public IIntradayTransformation Copy() {
      return new NaTransformation();
    }
  }
}

/*
 * Recolours a value series by trading session: each tick is rebuilt with the on-hour or off-hour
 * colour, chosen by its X value's off-hours flag. The public constructor converts the colours once
 * to integer chart attribute values. The private constructor takes those integers, so Copy reuses
 * them without converting again.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using static System.Diagnostics.Contracts.Contract;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation {
  public class OffHourColorTransformation : IIntradayTransformation {
    public const string Id = "OffHourColorTransformation";
    private readonly int _onHourColor;
    private readonly int _offHourColor;
    public OffHourColorTransformation(Color onHourColor, Color offHourColor) :
      this(FdsChartUtilities.ColorToFdsChartAttributeValue(onHourColor),
        FdsChartUtilities.ColorToFdsChartAttributeValue(offHourColor)) {
    }

    private OffHourColorTransformation(int onHourColor, int offHourColor) {
      _onHourColor = onHourColor;
      _offHourColor = offHourColor;
    }

    public DataPoint[] TransformRT(IDictionary<string, DataPoint[]> rtTicksIn) {
      Requires(rtTicksIn != null);
      var ticks = rtTicksIn[TransformationKeys.ValueKey];
      var resultTicks = new DataPoint[ticks.Length];
      // An empty input array is returned as it is rather than the newly allocated one.
      if (!ticks.Any()) {
        return ticks;
      }
      for (var i = 0; i < ticks.Length; i++) {
        var isOffHours = ticks[i].X.IsOffHours;
        // With receives null and the chosen colour integer, producing a new point for the output
        // array instead of changing the input tick.
        resultTicks[i] = ticks[i].With(null, isOffHours ? _offHourColor : _onHourColor);
      }
      return resultTicks;
    }

    public IIntradayTransformation Copy() {
      return new OffHourColorTransformation(_onHourColor, _offHourColor);
    }
  }
}

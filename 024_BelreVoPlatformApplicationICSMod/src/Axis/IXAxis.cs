/*
 * Declares the x-axis contract: points are translated one at a time or as a sequence, added, and
 * given friendly names, a recalculation reports a bool, and the axis identifier and type can be
 * captured as an XAxisInfo. Also lists five y-axis positions, numbered 0 to 4.
 */
using System.Collections.Generic;
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public interface IXAxis
    {
        IEnumerable<DataPoint> TranslatePoints(IEnumerable<DataPoint> points);
        DataPoint TranslatePoint(DataPoint point);
        void AddPoints(IEnumerable<DataPoint> points);
        bool Recalculate();
        IEnumerable<DataPoint> GetFriendlyNames(IEnumerable<DataPoint> points);
        ulong AxisIdentifier { get; }
        XAxisType AxisType { get; }
        XAxisInfo GetSerializationInfo();
    }

    public enum YAxisPosition
    {
        [Description("Left")] Left = 0,
        [Description("Right")] Right = 1,
        [Description("Baseline")] Baseline = 2,
        [Description("Both")] Both = 3,
        [Description("Hidden")] Hidden = 4
    }
}

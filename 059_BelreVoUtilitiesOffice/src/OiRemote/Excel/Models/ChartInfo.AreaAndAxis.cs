/*
 * Reads chart-area styling and per-axis settings from a dynamic chart object into ChartAreaInfo
 * and ChartAxisInfo records as part of ChartInfo. ReadChartArea gets fill, line and font through
 * ChartStyleReader, then adds optional flags. ReadAxis builds its record field by field, passing
 * each property to ChartStyleReader.TryRead as a getter lambda plus a setter lambda. Two flags
 * decide what is read: isExcel gates rounded corners, and full gates the axis title font.
 */
using Microsoft.Office.Interop.Excel;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    public partial class ChartInfo : IWorkbookObject
    {
        /// <summary>
        /// The chart is dynamic, so ChartArea and its members are resolved at run time; fill, line
        /// and font are read on every call.
        /// </summary>
        static ChartAreaInfo ReadChartArea(dynamic chart, bool isExcel)
        {
            var area = new ChartAreaInfo
            {
                Fill = ChartStyleReader.ReadFill(chart.ChartArea.Format.Fill),
                Line = ChartStyleReader.ReadLine(chart.ChartArea.Format.Line),
                Font = ChartStyleReader.ReadFont(chart.ChartArea.Font),
            };

            // RoundedCorners is read only when isExcel is true, while Shadow below is read either
            // way.
            if (isExcel)
            {
                ChartStyleReader.TryRead(() => chart.ChartArea.RoundedCorners, v => area.RoundedCorners = v);
            }
            ChartStyleReader.TryRead(() => chart.ChartArea.Shadow, v => area.Shadow = v);

            return area;
        }

        static ChartAxisInfo ReadAxis(dynamic chart, XlAxisType axisType, XlAxisGroup axisGroup, Axis axis, bool full)
        {
            var axisInfo = new ChartAxisInfo();

            // Enabled comes from the chart's HasAxis indexer rather than from the axis object;
            // nothing here checks that axis matches axisType and axisGroup.
            ChartStyleReader.TryRead(() => chart.HasAxis[axisType, axisGroup], v => axisInfo.Enabled = v);

            ChartStyleReader.TryRead(() => axis.HasTitle, v => axisInfo.HasTitle = v);
            ChartStyleReader.TryRead(() =>
            {
                // Caption is read only when the axis has a title, and its font only when full is
                // also true.
                if (axis.HasTitle)
                {
                    axisInfo.TitleText = axis.AxisTitle.Caption;
                    if (full)
                    {
                        axisInfo.TitleFont = ChartStyleReader.ReadFont(axis.AxisTitle.Font);
                    }
                }
                // The returned value is discarded by the empty setter; the work happens through
                // the assignments inside this getter.
                return true;
            }, v => { });

            ChartStyleReader.TryRead(() => axis.HasMajorGridlines, v => axisInfo.HasMajorGridlines = v);
            ChartStyleReader.TryRead(() => axis.HasMinorGridlines, v => axisInfo.HasMinorGridlines = v);

            ChartStyleReader.TryRead(() => axis.ReversePlotOrder, v => axisInfo.ReversePlotOrder = v);

            ChartStyleReader.TryRead(() => axis.MinimumScale, v => axisInfo.MinimumScale = v);
            ChartStyleReader.TryRead(() => axis.MaximumScale, v => axisInfo.MaximumScale = v);

            ChartStyleReader.TryRead(() => axis.MajorUnit, v => axisInfo.MajorUnit = v);
            ChartStyleReader.TryRead(() => axis.MinorUnit, v => axisInfo.MinorUnit = v);

            ChartStyleReader.TryRead(() => axis.MinimumScaleIsAuto, v => axisInfo.MinimumScaleIsAuto = v);
            ChartStyleReader.TryRead(() => axis.MaximumScaleIsAuto, v => axisInfo.MaximumScaleIsAuto = v);
            ChartStyleReader.TryRead(() => axis.MajorUnitIsAuto, v => axisInfo.MajorUnitIsAuto = v);
            ChartStyleReader.TryRead(() => axis.MinorUnitIsAuto, v => axisInfo.MinorUnitIsAuto = v);

            ChartStyleReader.TryRead(() => axis.TickLabels.NumberFormat, v => axisInfo.NumberFormat = v);
            ChartStyleReader.TryRead(() => axis.TickLabelPosition, v => axisInfo.TickLabelPosition = v);
            ChartStyleReader.TryRead(() => axis.MajorTickMark, v => axisInfo.MajorTickMark = v);
            ChartStyleReader.TryRead(() => axis.MinorTickMark, v => axisInfo.MinorTickMark = v);
            ChartStyleReader.TryRead(() => axis.Crosses, v => axisInfo.Crosses = v);
            ChartStyleReader.TryRead(() => axis.CrossesAt, v => axisInfo.CrossesAt = v);
            ChartStyleReader.TryRead(() => axis.ScaleType, v => axisInfo.ScaleType = v);

            ChartStyleReader.TryRead(() => axis.DisplayUnit, v =>
            {
                // A DisplayUnit equal to xlNone is not copied, so the field keeps its default.
                if (v != (XlDisplayUnit)XlConstants.xlNone)
                {
                    axisInfo.DisplayUnit = v;
                }
            });

            return axisInfo;
        }
    }
}

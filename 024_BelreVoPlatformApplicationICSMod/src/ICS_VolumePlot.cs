/*
 * A volume plot that creates and wires its own default volume series when built without children.
 * After each update it sets or clears Y threshold attributes per axis, so that volume outliers
 * fall outside the axis range. Thresholds are keyed by each series' axis and written both to the
 * plot's style attributes and to the chart.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using System.Globalization;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ICS_VolumePlot : ICS_Plot
    {
        public ICS_VolumePlot(
            ICS_State state,
            string plotName,
            IList<string> attrs,
            IEnumerable<ICS_Series> children,
            string label,
            IXAxis xAxis)
            : base(state, plotName, attrs, children, label, xAxis)
        {
            _type = "Volume Plot";

            //we need to check for null children because in batching we call 2 different
            //ctors and  we don't want to register the same event twice.
            if (children == null)
            {
                // The default series comes from the chart's volume series info. The plot
                // subscribes to it so that it hears the series' property changes.
                SeriesInfo info = _state.GetSeriesCollection().getVolumeSeries();
                ICS_Series defaultSeries = ICS_Factories.CreateSeriesObject(
                    _state,
                    info,
                    String.Empty,
                    new List<string>(),
                    null,
                    String.Empty,
                    true,//ensure unique
                    null,
                    XAxis,
                    EndOfLineLabelsType.None);
                defaultSeries.PropertyChanged += OnSeriesEvent;

                // An empty placement puts the series on the right axis. Otherwise the placement
                // text is parsed, and text that is not an integer leaves axisIndex at 0.
                string defaultAxisAssignment = GetAxisPlacement(info.AxisGroup, defaultSeries);
                if (string.IsNullOrEmpty(defaultAxisAssignment))
                {
                    defaultSeries.SetAxis(1); //Series on right
                }
                else
                {
                    int axisIndex;
                    int.TryParse(defaultAxisAssignment, out axisIndex);
                    defaultSeries.SetAxis(axisIndex);
                }

                AddChild(defaultSeries, -1);
            }
        }

        public override bool SupportsDrawingTools()
        {
            return true;
        }

        /* Edge case scenarios -
         * VolumeSeries has outliers and -
         * Outliers present onleft and right axes just on one side of the chart or both
         */
        public override void ProcessUpdate(
            bool updateChildren,
            DataRequestGroup fqlRequests)
        {
            // Thresholds are recomputed after the base update, so the outlier limit uses freshly
            // processed data points.
            base.ProcessUpdate(updateChildren, fqlRequests);
            HandleOutliers();
        }

        public void HandleOutliers()
        {
            // OrderBy is stable and gives non-volume series key 0 and volume series key 1. A
            // volume series therefore writes its thresholds after any other series on the same
            // axis has cleared them, and its values are the ones that remain.
            Func<ICS_Series, int> sortByVolumeSeriesLast = (series => {
                return (series as ICS_VolumeSeries) == null ? 0 : 1;
            });

            IEnumerable<ICS_Series> sortedList =
                Series.OrderBy<ICS_Series, int>(sortByVolumeSeriesLast);

            foreach (var iCS_Series in sortedList) //filtering from the pre sorted list ensures that VolumeSeries are considered last
            {
                if (iCS_Series != null)
                {
                    // Axes 0 and 1 share the unnumbered attribute names. Axis 1 gives YThreshMax
                    // and YThreshMin, while axis 2 gives Y2ThreshMax and Y2ThreshMin.
                    var index = iCS_Series.GetAxis().ToString(System.Globalization.CultureInfo.InvariantCulture);
                    if (index == "1" || index == "0")
                        index = "";
                    string tMax = String.Format("Y{0}ThreshMax", index);
                    string tMin = String.Format("Y{0}ThreshMin", index);

                    var series = iCS_Series as ICS_VolumeSeries;
                    // In tick mode a volume series falls through to the else branch and clears its
                    // axis thresholds like any other series.
                    if (null != series && IsTickMode == false)
                    {
                        //Outliers will be excluded on the Y-Axis
                        double thresholdMax = series.GetOutlierLimit();
                        // When the limit is not above zero, nothing is set or removed for this
                        // axis, so earlier threshold values stay in place. Otherwise the axis runs
                        // from 0 to the limit; for example, a limit of 8 gives 0 to 8.
                        if(thresholdMax.AlmostGreaterThan(0))
                        {
                            ObjectAttributes.ChangeStyleAttribute(tMax, thresholdMax.ToString(System.Globalization.CultureInfo.InvariantCulture));
                            ObjectAttributes.ChangeStyleAttribute(tMin, "0.0");
                            _state.GetChart().SetAttribute(Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, tMax, thresholdMax);
                            _state.GetChart().SetAttribute(Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, tMin, 0);
                        }
                    }
                    else
                    {
                        // Clearing writes empty strings to the chart instead of leaving the old
                        // values there.
                        ObjectAttributes.RemoveStyleAttribute(tMax);
                        ObjectAttributes.RemoveStyleAttribute(tMin);
                        _state.GetChart().SetAttribute(Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS | BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, tMax, "");
                        _state.GetChart().SetAttribute(Name, BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS | BelreVo.Interop.WelleDorUnicode.SetFlags.SET_NO_FLAGS, tMin, "");
                    }
                }
            }
        }
    }
}

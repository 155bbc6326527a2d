using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Plot;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Core;
using AxisType = BelreVo.Platform.Application.ICS.General.AxisType;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    /// An overview plot that mirrors the detail plot's first series and holds the zoom window's
    /// begin and end extents.
    /// </summary>
    public class ZoomPlot : ICS_Plot
    {
        public const string ZoomExtentsPropertyName = "ZoomExtents";
        private readonly ObservableProperty<ZoomExtents> _zoomExtents;
        public ZoomExtents ZoomExtents
        {
            get { return _zoomExtents.Value; }
            set { _zoomExtents.Value = value; }
        }

        private ICS_Series MirrorSeries
        {
            // The mirror is always the zoom plot's first series. It is null until
            // CreateOrReplaceMirrorSeries adds one.
            get { return Series.FirstOrDefault(); }
        }

        private ICS_Series PrimarySeries
        {
            get
            {
                var detailPlot = DetailPlot;

                // If there is no detail plot, then return null.
                if (detailPlot == null)
                    return null;

                // If there are no series in the detail plot, then return null.
                return detailPlot.Series.FirstOrDefault();
            }
        }

        /// <summary>
        /// The plot that the zoom plot will draw the data of, and
        /// will be cropped as per the zoom bounds.
        /// </summary>
        private ICS_Plot DetailPlot
        {
            get
            {
                // The detail plot is taken to be the chart's first plot. When the zoom plot itself
                // is first, there is nothing to mirror.
                var detailPlot = _state.GetIcsChart().Plots.FirstOrDefault();

                // If the first plot is the zoomPlot, then
                // there is no detail plot.
                if (this == detailPlot)
                    return null;

                return detailPlot;
            }
        }

        public override PlotSizeDescriptor GetPlotSizeDescriptor()
        {
            // Fixed sizing keeps the strip at 0.1 regardless of how the other plots are sized.
            return PlotSizeDescriptor.CreateForFixedSizing(0.1f);
        }

        protected override bool SupportsFdsStats
        {
            get { return false; }
        }

        public ZoomPlot(
            ICS_State state,
            string name,
            IList<string> attrs,
            string label,
            IXAxis xAxis)
        : base(state, name, attrs, Enumerable.Empty<ICS_Series>(), label, xAxis)
        {
            _type = "Zoom Plot";

            // set up the _zoomExtents
            var beginValue = DataPointComponentFactory.CreateDataPointComponent(0d, DataType.Float);
            // Placeholder extents of 0 to 100000 with neither edge stuck. Deserialization or later
            // updates replace them.
            var endValue = DataPointComponentFactory.CreateDataPointComponent(100000d, DataType.Float);
            _zoomExtents = CreateProperty(ZoomExtentsPropertyName, new ZoomExtents(new BeginZoomExtent(beginValue, false), new EndZoomExtent(endValue, false)));
        }

        // Tooltips for chart objects are stored in the imrCriteria variable in order for an
        // external module to be able to retrieve them for the chartlist and linklist
        // modules (a plugin layer dependency layer reversal). We don't want zoom plot
        // tooltips to be stored there, so we use the local member variable instead.
        public override string Tooltip
        {
            get
            {
                // Always reset to empty so that no zoom plot tooltip is stored or returned.
                _tooltip = string.Empty;
                return _tooltip;
            }
        }

        public override bool SupportsDrawingTools()
        {
            return false;
        }

        public override void OnAddedToIcsChart()
        {
            base.OnAddedToIcsChart();

            // The mirror must exist before the chart's series events start firing. Every
            // subscription here must have a matching unsubscribe in OnRemovedFromIcsChart, or the
            // handler stays attached.
            CreateOrReplaceMirrorSeries();

            var icsChart = _state.GetIcsChart();
            icsChart.SeriesCollectionUpdated += ReevaluateDetailPlot;
        }

        public override void OnRemovedFromIcsChart()
        {
            base.OnRemovedFromIcsChart();

            var icsChart = _state.GetIcsChart();
            icsChart.SeriesCollectionUpdated -= ReevaluateDetailPlot;
        }

        public void ReevaluateDetailPlot()
        {
            CreateOrReplaceMirrorSeries();
        }

        public override void RequestUpdate(bool updateChildren, DataRequestGroup fqlRequests)
        {
            // Properties are copied from the primary series before the base update issues data
            // requests, so the mirror fetches with the same dates, frequency and currency.
            SyncPropertiesToMaster();
            base.RequestUpdate(updateChildren, fqlRequests);
        }

        /// <summary>
        /// Sets properties on the series info passed in to reflect
        /// that the series is NOT for a report viewer.
        /// </summary>
        private static SeriesInfo MakeNotForReportView(SeriesInfo seriesInfo)
        {
            var behavior = seriesInfo.Behavior;
            IList<DataSourceReference> referencesWithoutCharts = new List<DataSourceReference>();
            foreach (var reference in behavior.DataSourceReferences)
            {
                // The data-source link is cleared from each reference while null entries are kept
                // as they are, so the list keeps its length.
                referencesWithoutCharts.Add(reference != null ? reference.With(null, null, false, null, null) : reference);
            }

            behavior = behavior.With(null, null, referencesWithoutCharts, null);
            return new SeriesInfo(behavior);
        }

        private void CreateOrReplaceMirrorSeries()
        {
            if (DetailPlot == null)
                return;

            if (PrimarySeries == null)
                return;

            var seriesInfo = MakeNotForReportView(PrimarySeries.GetDefaultSeriesInfo());
            // This sets the mirror's interactivity mode attribute to "0".
            seriesInfo.Behavior.FdsChartAttributes[FdsChartConstants.InteractivityModeAttributeName] = "0";

            // Add or replace series if it's missing or not the same as the primary series
            if (MirrorSeries == null)
            {
                // When there is no mirror yet, it is added through the chart as a new series group
                // under this plot's name. This path runs before the Id check below, which then
                // normally matches.
                var seriesBehaviorGroup = new SeriesBehaviorGroup("MirroredGroup", "", new[] { seriesInfo.Behavior });
                _state.GetIcsChart().AddSeriesGroup(new SeriesGroup(_state.StateImpl, seriesBehaviorGroup), Name, new List<string>());
                InitFreshMirrorSeries();
            }

            // If the master series changed, we need to readd the series.
            if (MirrorSeries.SeriesBehavior.Id != PrimarySeries.SeriesBehavior.Id)
            {
                ReplaceSeries(MirrorSeries, seriesInfo, new List<string>());
                InitFreshMirrorSeries();
                ChartParent.Update();
            }
        }

        private void InitFreshMirrorSeries()
        {
            MirrorSeries.Removable = false;
            MirrorSeries.SetCompare(false);
            MirrorSeries.SetSeriesEndOfLineLabelsMode(EndOfLineLabelsType.None);
            MirrorSeries.ClearAnnotationInfo();
            MirrorSeries.SupportsAnnotations = false;
            MirrorSeries.ChangeDrawStyle(new IcsDrawStyle(LineDrawStyleCategory.Instance, DrawStyle.FC_DRAW_LINE));
            // SetAxisHack is called only when an axis is currently selected, which avoids
            // redundant changes.
            if (MirrorSeries.SelectedAxis != AxisType.AXIS_AUTO)
                MirrorSeries.SetAxisHack(AxisType.AXIS_AUTO);
        }

        private void SyncPropertiesToMaster()
        {
            if (PrimarySeries == null || MirrorSeries == null)
                return;

            // These settings are reapplied on every update because the mirror must stay
            // non-removable and non-compare even if something else changes them.
            MirrorSeries.Removable = false;
            MirrorSeries.SetCompare(false);
            // Only the date part of the primary series' start and end is copied.
            MirrorSeries.SetStartDate(PrimarySeries.StartDate.Date);
            MirrorSeries.SetEndDate(PrimarySeries.EndDate.Date);
            MirrorSeries.SetCompositeReturns(PrimarySeries.CompositeReturns);
            MirrorSeries.SetCompositeWeightings(PrimarySeries.CompositeWeightings);
            UpdateIndividualFrequency(PrimarySeries.Frequency);

            foreach (var attrPair in Attributes.GetAttrsAsDictionary(PrimarySeries.ObjectAttributes.GetUserAttributes()))
                MirrorSeries.ObjectAttributes.ChangeUserAttribute(attrPair.Key, attrPair.Value);

            // A defaulted currency is mirrored as defaulted rather than copied, so the mirror
            // keeps following the default.
            if (PrimarySeries.CurrencyResolver.IsDefaulted)
                MirrorSeries.DefaultCurrency();
            else
                MirrorSeries.SetCurrency(PrimarySeries.CurrencyResolver.GetCurrencyInfo());
        }

        public override bool CanBeModifiedByUser
        {
            get
            {
                return false;
            }
        }
    }
}

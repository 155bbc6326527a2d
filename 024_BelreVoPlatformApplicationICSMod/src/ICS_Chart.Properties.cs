/*
 * Holds part of ICS_Chart: a data list that raises chart events when it changes, the name strings
 * used for observable properties, and handlers that pass property changes on to the rest of the
 * chart. The list reports each added or removed item by the name of its Y component. The handlers
 * update drawings, stats display or label position when the matching value changes.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.ChartEventArgs;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.Model.HorizontalZoom;
using BelreVo.Platform.Application.ICS.Model.TopPanelPlugins;
using log4net;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model
{
    public abstract partial class ICS_Chart : ICS_Object, ISingleDimensionAttributes
    {
        /// <summary>
        /// These members hide the List methods with new rather than overriding them, so events are
        /// raised only when the call goes through an IcsDataList reference, not through a
        /// List&lt;ICS_Data&gt; or interface reference.
        /// </summary>
        internal class IcsDataList : List<ICS_Data>
        {
            private ICS_Chart _chart;

            public IcsDataList(ICS_Chart chart)
            {
                _chart = chart;
            }

            /// <summary>
            /// Events are raised only after all items are added, one for each item in the order
            /// given.
            /// </summary>
            public new void AddRange(IEnumerable<ICS_Data> toAdd)
            {
                base.AddRange(toAdd);

                foreach (ICS_Data d in toAdd)
                {
                    _chart.RaiseChartEvent(new DataAddedEventArgs(d.Y.Name));
                }
            }

            public new void Add(ICS_Data toAdd)
            {
                base.Add(toAdd);

                _chart.RaiseChartEvent(new DataAddedEventArgs(toAdd.Y.Name));
            }

            /// <summary>
            /// The removal event is raised even when the item was not in the list.
            /// </summary>
            public new void Remove(ICS_Data toRemove)
            {
                base.Remove(toRemove);

                _chart.RaiseChartEvent(new DataRemovedEventArgs(toRemove.Y.Name));
            }

            public new void RemoveAt(int index)
            {
                // The name is read before removing, because after the removal the index points to
                // a different item or is out of range.
                string dataName = this[index].Y.Name;
                base.RemoveAt(index);

                _chart.RaiseChartEvent(new DataRemovedEventArgs(dataName));
            }

            public new void Clear()
            {
                // Events are raised while the items are still in the list; the list is emptied
                // only afterwards.
                foreach (ICS_Data d in this)
                {
                    _chart.RaiseChartEvent(new DataRemovedEventArgs(d.Y.Name));
                }
                base.Clear();
            }
        }

        private static readonly ILog Log = LogManager.GetLogger(typeof(ICS_Chart));

        #region Properties

        #region Internal Containerized Properties

        /// <summary>
        /// Returns the first plot that is a ZoomPlot, or null when there is none.
        /// </summary>
        private ZoomPlot GetZoomPlot()
        {
            return Plots.OfType<ZoomPlot>().FirstOrDefault();
        }

        private bool IsZoomPlot(ICS_Plot plot)
        {
            return plot == ZoomPlot;
        }

        #endregion

        #region Public Containerized Properties

        /// <summary>
        /// The top panel counts as open only when the user wants it open, it can be opened, and the
        /// chart type has a top panel plugin other than None.
        /// </summary>
        private bool GetIsTopPanelOpen()
        {
            return (DoesUserWantTopPanelOpen && CanOpenTopPanel && ChartTypeBehavior.TopPanelPlugin != BelreVo.Platform.Application.ICS.General.TopPanelPlugins.None);
        }

        #endregion

        #region Properties With Backing ObservableProperties

        #region SeriesObjects

        internal static readonly string SeriesObjectsPropertyName = "SeriesObjects";

        #endregion //SeriesObjects

        #region Frequency

        private bool GetFrequencyGuaranteesUniqueValues()
        {
            return Frequency.GuaranteesUniqueValues();
        }

        #endregion //Frequency

        #region FDSStatsSeriesPropertyInfo

        public static readonly string FDSStatsPropertyName = "FDSStatsPropertyInfo";

        #endregion

        #region HomeExchange

        public static readonly string HomeExchangePropertyName = "HomeExchange";

        #endregion

        #region IsTypeAheadPrimaryOnly

        public static readonly string TypeAheadPrimaryOnlyPropertyName = "IsTypeAheadPrimaryOnly";

        #endregion

        #region TodayLineVisibleMillisecondsOffsetProperty

        /// <summary>
        /// The new value is ignored; any change makes the drawings tool manager update its
        /// drawings.
        /// </summary>
        private void OnTodayLineVisibleChanged(object sender, ValueChangedEventArgs<bool> __)
        {
            GetDrawingToolsManager().UpdateDrawings(true);
        }

        #endregion

        #region TimeZoneProperty

        public static readonly string TimeZonePropertyName = "TimeZoneProperty";

        #endregion // TimeZoneProperty

        #region EndOfLineLabelsMode

        public static readonly string EndOfLineLabelsModePropertyName = "EndOfLineLabelsMode";

        #endregion

        #region StatsDisplayMode

        public static readonly string StatsDisplayModePropertyName = "StatsDisplayMode";

        /// <summary>
        /// The stats property info gets the new mode first, and only after that do the
        /// StatsDisplayTypeChanged listeners run with the old and new values.
        /// </summary>
        private void OnStatsDisplayModeChanged(object sender, ValueChangedEventArgs<StatsDisplayType> args)
        {
            FDSStatsSeriesPropertyInfo.SetStatsDisplayMode(StatsDisplayMode);
            StatsDisplayTypeChanged(args.OldValue, args.NewValue);
        }

        #endregion

        #region LabelPositionProperty

        public static readonly string LabelPosPropertyName = "LabelPos";

        /// <summary>
        /// Passes the old and new label positions on to LabelPositionChanged.
        /// </summary>
        private void OnLabelPosChanged(object sender, ValueChangedEventArgs<LabelPosition> args)
        {
            LabelPositionChanged(args.OldValue, args.NewValue);
        }

        #endregion


        #endregion

        #endregion
    }
}

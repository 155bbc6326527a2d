/*
 * Describes how one drawing tool behaves: whether it is supported and persists across charts, its
 * data associations, chart event type, property name, cursor, and whether it draws as a rectangle.
 * Three read-only flags are derived from DataAssociations by bitwise tests.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model.Drawings {
    public class DrawingToolBehavior {

        #region Properties

        /// <summary>
        /// Builds a fresh instance on every access, so changing the returned object does not affect
        /// other callers.
        /// </summary>
        public static DrawingToolBehavior Default { get { return new DrawingToolBehavior(); } }

        public bool IsSupported { get; set; }

        public bool IsPersistentAcrossCharts { get; set; }

        public DataAssociationTypes DataAssociations { get; set; }

        public AlvatecChartEventType ChartEventType { get; set; }

        public string PropertyName { get; set; }

        /// <summary>
        /// Reading never yields null: an unset or null cursor name comes back as an empty string.
        /// </summary>
        public string CursorName { get { return _cursorName ?? string.Empty; } set { _cursorName = value; } }

        public bool DrawAsRect { get; set; }

        public bool IsTickerBased { get { return 0 != (DataAssociations & DataAssociationTypes.Ticker); } }

        public bool IsSeriesBased { get { return 0 != (DataAssociations & DataAssociationTypes.Series); } }

        /// <summary>
        /// HasFlag is true only when every bit of RefersToParentSeriesData is set, whereas the two
        /// properties above are true when any bit overlaps.
        /// </summary>
        public bool RefersToPrimarySeriesData { get { return DataAssociations.HasFlag(DataAssociationTypes.RefersToParentSeriesData); } }
        #endregion Properties


        #region Fields

        private string _cursorName;
        #endregion Fields
    }
}

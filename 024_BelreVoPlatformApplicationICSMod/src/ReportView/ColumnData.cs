using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
    /// <summary>
    ///     Holds all of the required data needed to create columns in the report view
    /// </summary>
    public class ColumnData
    {
        /// <summary>
        /// Default is only a field initializer; the constructor always overwrites it with the
        /// selected parent axis.
        /// </summary>
        private readonly AxisType _axisType = AxisType.AXIS_AUTO;

        private readonly IList<CellData> _cellData;

        private readonly ReportViewTitle _displayName;

        private readonly string _icsDataName;

        private readonly IEnumerable<OptionalReportDataInfo> _optionalReportDataInfos;

        private readonly DataViewColumnSortValue _sortValue;

        private readonly XAxisType _xAxisType;

        /// <summary>
        ///     Construct new column data
        /// </summary>
        /// <param name="parentDataName">Data name</param>
        /// <param name="displayName">Name to display in the report view</param>
        /// <param name="cellData">Holds the row values and value for this column</param>
        /// <param name="sortVal"></param>
        /// <param name="selectedParentAxis">Axis selected for the chart</param>
        /// <param name="xAxisType"></param>
        /// <param name="optionalReportData"> </param>
        public ColumnData(string parentDataName,
                          ReportViewTitle displayName,
                          IList<CellData> cellData,
                          DataViewColumnSortValue sortVal,
                          AxisType selectedParentAxis,
                          XAxisType xAxisType,
                          IEnumerable<OptionalReportDataInfo> optionalReportData)
        {
            // Only these four arguments are checked; parentDataName may be null and is stored as
            // given.
            if (null == displayName) throw new ArgumentNullException("displayName");
            if (null == cellData) throw new ArgumentNullException("cellData");
            if (null == sortVal) throw new ArgumentNullException("sortVal");
            if (null == optionalReportData) throw new ArgumentNullException("optionalReportData");

            _displayName = displayName;
            // Stored by reference, not copied, so changes the caller makes to this list show up in
            // CellData.
            _cellData = cellData;
            _sortValue = sortVal;
            _icsDataName = parentDataName;
            _axisType = selectedParentAxis;
            _xAxisType = xAxisType;
            // Copied into a new list so later changes to the caller's sequence do not alter this
            // column, and a lazy query is evaluated once here.
            _optionalReportDataInfos = new List<OptionalReportDataInfo>(optionalReportData);
        }

        /// <summary>
        ///     Holds row data
        /// </summary>
        public IEnumerable<CellData> CellData
        {
            // Exposed as IEnumerable, but the value is the same list passed to the constructor.
            get { return _cellData; }
        }

        /// <summary>
        ///     Name that should be displayed in the column header
        /// </summary>
        public ReportViewTitle DisplayName
        {
            get { return _displayName; }
        }

        /// <summary>
        ///     The name of the data that this DataViewColumn is associated with.
        /// </summary>
        public string ActualName
        {
            get { return _icsDataName; }
        }

        /// <summary>
        ///     The value associated with this indicating what our sort order should be.
        /// </summary>
        public DataViewColumnSortValue SortValue
        {
            get { return _sortValue; }
        }

        /// <summary>
        ///     The Axis that a particular sereies is bound to.
        /// </summary>
        public AxisType Axis
        {
            get { return _axisType; }
        }

        /// <summary>
        ///     The Xaxis for the Report view
        /// </summary>
        public XAxisType XAxis
        {
            get { return _xAxisType; }
        }

        /// <summary>
        ///     <para>
        ///         Returns a list of optional names to give to the columns of this report that this particular column is accociated
        ///         with.
        ///     </para>
        ///     <para>
        ///         if this dictionary is null or empty it means that this column will have no additional report view info
        ///     </para>
        ///     <para>
        ///         If this Dictionary contains more than one element it means that this particular column is bound to a computed
        ///         series.
        ///     </para>
        ///     <para>
        ///         When a computed series is bound up to more than one column the report view is charged with providing these
        ///         additional
        ///         columns and displaying it using a special color coding scheme.
        ///     </para>
        /// </summary>
        public IEnumerable<OptionalReportDataInfo> ReportViewOptionalData
        {
            // Never null, because the constructor requires a non-null sequence and copies it; an
            // empty list means no extra report data.
            get { return _optionalReportDataInfos; }
        }
    }
}

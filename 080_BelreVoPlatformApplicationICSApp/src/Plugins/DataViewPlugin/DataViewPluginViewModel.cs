/*
 * Keeps a grid-ready table of series values aligned by date, plus the column list a WPF DataGrid
 * binds to, in step with processor events from the plugin dispatcher. Each processor event is
 * moved onto the UI thread and routed by its argument type to the clear, merge, replace, delete,
 * rename or axis handlers, which edit the DatumTable. The table reports its schema changes back
 * through OnDatumTableChanged, which keeps ColumnCollection matching it and ordered by sort value.
 * User commands flow the other way: CommandHandler turns them into view-model events for the
 * dispatcher. A time zone or date format change clears the table and requests a fresh load, since
 * every date cell's text depends on both.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Data.Common;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Media;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin;
using BelreVo.Platform.Application.ICS.General.DataViewPlugin.EventArgs;
using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ReportView;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public class DataViewPluginViewModel
        : PluginViewModelBase
    {
        /// <summary>
        /// Property name raised whenever the optional data map changes, so bindings re-read
        /// ReportViewOptionalDataInfo.
        /// </summary>
        public const string ReportViewOptionalDataInfoPropertyName = "ReportViewOptionalDataInfo";

        /// <summary>
        /// Column holding each row's X-axis datum; merge and replace align rows against it, and
        /// replace always keeps it even when the incoming column set does not name it.
        /// </summary>
        private const string AlignmentColumnName = "Date";

        #region <-- Private Members -->

#pragma warning disable 0169, 0414, 0219, 0649

        private BelreVo.Platform.Application.ICS.General.IcsPluginFramework.PluginDispatcher _dispatcher;
        private ICoordinator _coordinator;
        /// <summary>
        /// Optional report data per series, keyed by the formatted column path; replace fills it,
        /// delete removes one entry, clear empties it.
        /// </summary>
        private readonly IDictionary<string, IEnumerable<OptionalReportDataInfo>> _reportViewOptionalDataInfo = new Dictionary<string, IEnumerable<OptionalReportDataInfo>>();
        /// <summary>
        /// Points currently shown with a highlight background; UnFlashRTField turns each back to
        /// white and empties the list.
        /// </summary>
        private ICollection<BaseDatumViewModel> _tickedPoints = new Collection<BaseDatumViewModel>();

#pragma warning restore 0169, 0414, 0219, 0649

        #endregion

        #region <-- Public Methods -->

        /// <summary>
        /// Exposes the map as a read-only sequence of pairs so callers cannot edit it.
        /// </summary>
        public IEnumerable<KeyValuePair<string, IEnumerable<OptionalReportDataInfo>>> ReportViewOptionalDataInfo
        {
            get { return this._reportViewOptionalDataInfo; }
        }
        #endregion

        // precision stored as number of decimal places.
        public IDictionary<string, int> DecimalPrecision = new Dictionary<string, int>();
        /// <summary>
        /// Rows are dates and columns are series holding BaseDatumViewModel cells; its change
        /// events drive ColumnCollection.
        /// </summary>
        internal DatumTable Data { get; private set; }
        /// <summary>
        /// Axis per series name; axis-change events and replace update it without touching the
        /// table.
        /// </summary>
        internal IDictionary<string, AxisType> DataAxis = new Dictionary<string, AxisType>();
        /// <summary>
        /// Columns the view binds to, kept ordered by SortVal; each binds by path to a DatumTable
        /// column name.
        /// </summary>
        internal ObservableCollection<SortableDataGridTextColumn> ColumnCollection { get; private set; }

        private readonly DispatcherTimer _unFlashTimer;

        /// <summary>
        /// Returns the stored number of decimal places for the series, or 2 when none has been set.
        /// </summary>
        public int GetDecimalPrecision(string dataName)
        {
            Contract.Requires(null != dataName);

            return (this.DecimalPrecision.TryGetValue(dataName, out int p)) ? p : 2;
        }

        /// <summary>
        /// Stores the precision and rebuilds every existing cell of that column with it, keeping
        /// each cell's text and background colours. Cells that are not BaseDatumViewModel, such as
        /// DBNull, are left alone. The column must exist in Data, because the DataRow indexer
        /// throws for an unknown column name.
        /// </summary>
        public void SetDecimalPrecision(string dataName, int precision)
        {
            Contract.Requires(null != dataName);
            this.DecimalPrecision[dataName] = precision;

            var dateFormatInfo = Services
                .GetServiceOrThrow<IHostSettingsService>()
                .DateFormat;

            
            foreach (DataRow row in this.Data.Rows)
            {
                if (row[dataName] is BaseDatumViewModel dataPt)
                {
                    row[dataName] = BaseDatumViewModel.Create(dataPt.Data,
                                                              dateFormatInfo,
                                                              precision,
                                                              dataPt.TextColor,
                                                              dataPt.BackgroundColor);
                }
            }
        }


        /// <summary>
        /// Wires the view model to the dispatcher in both directions: processor events come in
        /// through OnProcessorEvent, and this view model's events go out to HandleViewModelEvent.
        /// Data is created before its TableChangedEvent is hooked, so every column added afterwards
        /// reaches ColumnCollection.
        /// </summary>
        public DataViewPluginViewModel(IServiceProvider services)
            : base(services)
        {
            this._dispatcher = services.GetService<BelreVo.Platform.Application.ICS.Model.PluginDispatcher>();
            this._coordinator = services.GetServiceOrThrow<ICoordinator>(IcsApplicationStrings.CoordinatorServiceRequiredError);
            this._dispatcher.ProcessorEvent += this.OnProcessorEvent;
            this.ViewModelEvent += this._dispatcher.HandleViewModelEvent;
            this.ColumnCollection = new ObservableCollection<SortableDataGridTextColumn>();
            this.Data = new DatumTable();
            this.Data.TableChangedEvent += this.OnDatumTableChanged;

            // Both settings share one handler that clears the table and requests the data again;
            // the subscription asks for delivery on the UI thread.
            this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .Subscribe("TimeZone", this.OnTimeZoneOrDateFormatChanged, ThreadType.UI);

            this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .Subscribe("DateFormat", this.OnTimeZoneOrDateFormatChanged, ThreadType.UI);

            // Bound to the creating thread's dispatcher with a 500 ms interval; each tick calls
            // UnFlashRTField, which stops the timer again.
            _unFlashTimer = new DispatcherTimer(TimeSpan.FromMilliseconds(500), DispatcherPriority.Normal, (_, __) => UnFlashRTField(), Dispatcher.CurrentDispatcher);
        }

        public override void Dispose()
        {
            // Removes the handler added to the dispatcher and the two settings subscriptions added
            // by the constructor.
            this._dispatcher.ProcessorEvent -= this.OnProcessorEvent;
            this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .Unsubscribe("TimeZone", this.OnTimeZoneOrDateFormatChanged, ThreadType.UI);
            this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .Unsubscribe("DateFormat", this.OnTimeZoneOrDateFormatChanged, ThreadType.UI);
        }

        /// <summary>
        /// The handlers run through the coordinator on the UI thread, because they edit Data and
        /// ColumnCollection, which the grid binds to. Argument types not matched below are ignored.
        /// </summary>
        private void OnProcessorEvent(object sender, ProcessorEventArgs args)
        {
            this._coordinator.ScheduleOnUI(() =>
            {
                // This command will be sent from process for a clean snapshot load
                // It is also sent when the user has loaded from a chart from snapshot (i.e. not the refresh) or
                // by the blank fundamental series data view generation plugin
                if (args is ClearDataEventArgs)
                {
                    this.OnClear();
                }
                else if (args is MergeTableEventArgs mergeArgs)
                {
                    this.OnMergeTable(mergeArgs);
                }
                else if (args is DeleteDataEventArgs deleteArgs)
                {
                    this.OnDataDeleted(deleteArgs);
                }

                // It doesn't cause a new report to be generated, it only changes the axis parameter.
                else if (args is AxisChangeEventArgs axisChangeArgs)
                {
                    // Only the stored axis changes; the table and its columns stay as they are.
                    foreach (string name in axisChangeArgs.DataNames)
                        this.DataAxis[name] = axisChangeArgs.Axis;
                }
                else if (args is SeriesParentNameChangeEventArgs seriesParentArgs)
                {
                    this.OnSeriesParentNameChange(seriesParentArgs);
                }
                else if (args is ReplaceTableEventArgs replaceArgs)
                {
                    this.OnReplaceTable(replaceArgs);
                }
            });
        }

        #region IPlugin Members

        public IServiceProvider ServiceProvider
        {
            get { return this.Services; }
        }

        /// <summary>
        /// Turns data view commands into view-model events. It returns true for every command
        /// except Export, whose result says whether the file was written, and errorMsg is set only
        /// by a failed export. additionalParameters is cast per command: series names for delete,
        /// visibility and axis, and a file path for export.
        /// </summary>
        public bool CommandHandler(ExecutedRoutedEventArgs args, object additionalParameters, ref string errorMsg)
        {
            if (args.Command == DataViewCommands.DeleteSeries)
            {
                IParameterRegistry reg = this.ServiceProvider.GetServiceOrThrow<IParameterRegistry>();
                ChartProxy chart = this.Services.GetServiceOrThrow<IChartingApplication>().ShellViewModel.ChartApplication.Chart;
                // The chart counts as a comparison when the registry has a controller for its
                // comparison parameter; the delete event receives the negation of that.
                bool isComparison = reg.GetController(new ComparisonIdentifierParameter(chart)) != null;

                DeleteSeriesDataViewModelEventArgs deleteArgs = new DeleteSeriesDataViewModelEventArgs((IEnumerable<string>)additionalParameters, !isComparison);
                this.RaiseViewModelEvent(this, deleteArgs);
            }
            else if (args.Command == DataViewCommands.SetSeriesVisiblity)
            {
                // Only the exact, case-sensitive text "True" makes the series visible; any other
                // parameter hides them.
                bool isVisible = ((string)args.Parameter) == "True" ? true : false;

                this.RaiseViewModelEvent(this, new SetSeriesVisiblityEventArgs((IEnumerable<string>)additionalParameters, isVisible));
            }
            else if (args.Command == DataViewCommands.Export)
            {
                return this.ExportDataTable((string)additionalParameters, ref errorMsg);
            }
            else if (args.Command == DataViewCommands.ModifyAxis)
            {
                string param = ((string)args.Parameter);

                AxisType axisType;
                // Any parameter text not matched below falls back to AXIS_AUTO.
                if (param == "Left")
                {
                    axisType = AxisType.AXIS_LEFT;
                }
                else if (param == "Right")
                {
                    axisType = AxisType.AXIS_RIGHT;
                }
                else if (param == "Both")
                {
                    axisType = AxisType.AXIS_BOTH;
                }
                else if (param == "Hidden")
                {
                    axisType = AxisType.AXIS_HIDDEN;
                }
                else
                {
                    axisType = AxisType.AXIS_AUTO;
                }
                this.RaiseViewModelEvent(this, new ModifyAxisEventArgs((IEnumerable<string>)additionalParameters, axisType));
            }
            else if (args.Command == DataViewCommands.ToggleReportViewOptionalData)
            {
                string param = (string)args.Parameter;
                this.RaiseViewModelEvent(this, new ToggleReportViewOptionalDataEventArgs(param));
            }
            return true;
        }

        #endregion

        #region Data Table Column Methods

        /// <summary>
        /// Called when a view attaches; it gives that view fresh column objects.
        /// </summary>
        public void NewViewAttatched()
        {
            this.RegenerateColumns();
        }

        /// <summary>
        /// Copies each column's sort value, binding path and header into a new column object,
        /// because a WPF DataGrid column can belong to only one grid at a time. The old collection
        /// is cleared first so that any view still bound to it drops its columns before the
        /// property points at the new collection.
        /// </summary>
        private void RegenerateColumns()
        {
            // Create columns for the new view
            IList<SortableDataGridTextColumn> newColumns = new List<SortableDataGridTextColumn>();
            foreach (SortableDataGridTextColumn col in this.ColumnCollection)
            {
                SortableDataGridTextColumn newCol = new SortableDataGridTextColumn(col.SortVal);
                newCol.Binding = new Binding(((Binding)col.Binding).Path.Path);
                newCol.Header = col.Header;
                newColumns.Add(newCol);
            }

            // Set the new column collection. This will cause the view to generate new column objects.
            this.ColumnCollection.Clear();
            this.ColumnCollection = new ObservableCollection<SortableDataGridTextColumn>(newColumns);
        }

        /// <summary>
        /// The binding path equals the Data column name, so it is the key into each row.
        /// </summary>
        private string GetColumnBinding(SortableDataGridTextColumn col)
        {
            return ((Binding)col.Binding).Path.Path;
        }

        private string GetColumnTitle(SortableDataGridTextColumn col)
        {
            if(col == null)
            {
                throw new ArgumentNullException(nameof(col));
            }

            return (string)col.Header;
        }

        /// <summary>
        /// Writes Data as comma-separated text in ColumnCollection's order, so the file follows the
        /// grid's column order rather than the table's. Titles have their commas replaced by
        /// spaces, and every value is wrapped in double quotes. Each line ends with a trailing
        /// comma and "\n". Any exception, such as an unwritable path, returns false with its
        /// message in errorMsg, and the file may already be partly written.
        /// </summary>
        private bool ExportDataTable(string filename, ref string errorMsg)
        {
            try
            {
                using (StreamWriter stream = new StreamWriter(filename))
                {
                    IList<KeyValuePair<string, string>> titleSet = new List<KeyValuePair<string, string>>(this.Data.Columns.Count);
                                
                    foreach(SortableDataGridTextColumn col in this.ColumnCollection)
                    {
                        titleSet.Add(new KeyValuePair<string, string>(this.GetColumnTitle(col),
                                                                      this.GetColumnBinding(col)));
                    }

                    // *** OUTPUT COLUMN TITLES ***
                    foreach (var col in titleSet)
                    {
                        stream.Write(col.Key.Replace(',', ' '));
                        stream.Write(',');
                    }
                    stream.Write("\n");

                    // *** WRITE COLUMN DATA ***
                    foreach (DataRow row in this.Data.Rows)
                    {
                        foreach (var col in titleSet)
                        {
                            // The binding path selects the row value; an empty cell holds DBNull,
                            // whose text is empty.
                            stream.Write(String.Format("{0}{1}{0}", "\"", row[col.Value].ToString()));
                            stream.Write(',');
                        }

                        stream.Write("\n");
                    }
                }
            }
            catch (Exception e)
            {
                errorMsg = e.Message;
                return false;
            }
            return true;
        }
        #endregion

        #region Processor Event Handler Methods
        /// <summary>
        /// Resets all per-table state. Data.Clear raises TableClearedEventArgs, which empties
        /// ColumnCollection through OnDatumTableChanged.
        /// </summary>
        private void OnClear()
        {
            this.DataAxis.Clear();
            this.Data.Clear();
            this._reportViewOptionalDataInfo.Clear();
            this._tickedPoints.Clear();
            _unFlashTimer.Stop();
            OnPropertyChanged(ReportViewOptionalDataInfoPropertyName);
        }

        /// <summary>
        /// Retitles the grid column whose binding matches the renamed series; the table column
        /// keeps its name.
        /// </summary>
        private void OnSeriesParentNameChange(SeriesParentNameChangeEventArgs args)
        {
            foreach (SortableDataGridTextColumn col in this.ColumnCollection)
            {
                // For now, the binding on the data grid is the column name
                if (((Binding)col.Binding).Path.Path == args.DataChildName)
                    col.Header = args.NewDisplayName.GetReportTitle();
            }
        }

        private void OnTimeZoneOrDateFormatChanged(object sender, PropertyChangedEventArgs args)
        {
            this.RefreshAllData();
        }

        /// <summary>
        /// Removes the series column together with its axis and optional data entries. If that
        /// column is the first sort key of the default view, DeleteColumn triggers a full refresh
        /// instead of removing it.
        /// </summary>
        private void OnDataDeleted(DeleteDataEventArgs deleteArgs)
        {
            Contract.Requires(deleteArgs != null);

            this.Data.DeleteColumn(deleteArgs.Name);
            this.DataAxis.Remove(deleteArgs.Name);
            this._reportViewOptionalDataInfo.Remove(deleteArgs.Name);
            OnPropertyChanged(ReportViewOptionalDataInfoPropertyName);
            // When a single column is left, the whole view is cleared rather than showing a table
            // with no series.
            if (this.Data.Columns.Count == 1)
                this.OnClear();
        }
        #endregion

        #region Real Time Functions

        /// <summary>
        /// Stops the timer, returns each highlighted point to a white background and forgets them.
        /// </summary>
        private void UnFlashRTField()
        {
            _unFlashTimer.Stop();
            foreach (var oldPt in _tickedPoints)
            {
                oldPt.BackgroundColor = Colors.White;
            }
            _tickedPoints.Clear();

        }

        /// <summary>
        /// True when the date falls on the same day, in the host time zone, as the last row's
        /// alignment datum, as judged by ContainsDayRollover. Returns false for a null date, an
        /// empty table, or a last cell that is not a DateTimeDatumViewModel.
        /// </summary>
        bool SameDateAsEntireTable(DateTime? date)
        {
            if (date != null && Data.Rows.Count > 0)
            {
                var lastTableDatum = Data.Rows[Data.Rows.Count-1][AlignmentColumnName] as DateTimeDatumViewModel;
                if (lastTableDatum != null)
                {
                    var timeZone = Services
                        .GetServiceOrThrow<IHostSettingsService>()
                        .TimeZone;

                    return !DateTimeExtensions.ContainsDayRollover(lastTableDatum.UtcDateTime, date.Value, timeZone);
                }
            }
            return false;

        }

        /// <summary>
        /// Merges incoming points into existing columns only; a snapshot column whose formatted
        /// name is not in Data is skipped, so a merge never adds columns. Rows are treated as
        /// ordered by descending date. For each point, the scan stops at the first row whose date
        /// is not later than the point's date. Reaching the end appends a row, a strictly earlier
        /// row gets a new row inserted before it, and an equal date reuses that row. Table
        /// notifications are held until EndLoadData.
        /// </summary>
        private void OnMergeTable(MergeTableEventArgs mergeTableArgs)
        {
            Contract.Requires(mergeTableArgs != null);

            TimeZoneInfo timezone = this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .TimeZone;

            DateFormatInfo dateFmt = this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .DateFormat;

            this.Data.BeginLoadData();
            foreach (DataBucketSnapshot column in mergeTableArgs.Columns)
            {
                // if this column doesnt exist, continue.
                string colName = DataGridEventArgsHelper.FormatPathForDataColumn(column.AssociatedIcsDataName);
                if (!this.Data.Columns.Contains(colName))
                    continue;

                // the location to insert the next row
                int insertLocation = 0;

                foreach (DataPoint pt in column.BucketData)
                {
                    // Passed on as the rollover flag: true unless the point falls on the same day
                    // as the table's last row. A non-DateTime X value becomes null here, which
                    // also gives true.
                    var lastDateDid = !SameDateAsEntireTable(pt.X.Value as DateTime?);

                    // if we generate the BaseDatumViewModel on every iteration, we create a lot of garbage
                    // Datetime never changes, cache it.
                    BaseDatumViewModel xPtAsViewModel = BaseDatumViewModel.CreateXAxisDatum(pt.X.Value, mergeTableArgs.XAxisType, timezone, mergeTableArgs.HasIntradayData, dateFmt, lastDateDid);
                    BaseDatumViewModel rowDate = null;

                    // Example: with row dates 5, 3, 1 and a point dated 4, the scan stops at index
                    // 1 (4 ≥ 3). Because 4 > 3, a row is inserted there, giving 5, 4, 3, 1. A
                    // following point dated 3 resumes at index 1, stops at index 2 on equality and
                    // reuses that row.
                    for (; insertLocation < this.Data.Rows.Count; insertLocation++)
                    {
                        // compare against rows sequentially.
                        rowDate = (BaseDatumViewModel) this.Data.Rows[insertLocation][AlignmentColumnName];
                        if (xPtAsViewModel.CompareTo(rowDate) >= 0)
                            break;
                    }

                    // With an empty table the loop never runs: insertLocation is 0, which equals
                    // Rows.Count, so a row is appended.
                    if (insertLocation == this.Data.Rows.Count)
                        this.Data.Rows.Add(this.Data.NewRow());
                    else if (xPtAsViewModel.CompareTo(rowDate) > 0)
                        this.Data.Rows.InsertAt(this.Data.NewRow(), insertLocation);

                    try
                    {
                        // The alignment datum is written even on a reused row, replacing the old
                        // one with this point's datum.
                        this.Data.Rows[insertLocation][AlignmentColumnName] = xPtAsViewModel;
                        this.Data.Rows[insertLocation][colName] = BaseDatumViewModel.Create(
                            pt.Y.Value,
                            dateFmt,
                            this.GetDecimalPrecision(colName),
                            Colors.Black, Colors.White);
                    }
                    catch (NullReferenceException)
                    {
                        // The failed point is logged and skipped; the merge continues with the
                        // next point.
                        AtlasLogger.Error("Caught null ref exception in data view plugin view model on RT tick");
                    }
                }
            }
            this.Data.EndLoadData();
        }

        /// <summary>
        /// Rebuilds the table in place to match the incoming report. Existing rows are blanked
        /// rather than removed. Columns missing from the new set are deleted, and the rest are
        /// added or retitled. Rows are then sized to the master dates and filled. Columns that
        /// survive raise only ColumnChanged, so the grid keeps their column objects. All table
        /// notifications are queued until EndLoadData.
        /// </summary>
        private void OnReplaceTable(ReplaceTableEventArgs updateTableArgs)
        {
            Contract.Requires(updateTableArgs != null);

            this.Data.BeginLoadData();
            this.Data.NullOutAllCells();

            HashSet<string> colNameSet = new HashSet<string>((from col in updateTableArgs.Columns select col.ActualName));
            colNameSet.Add(AlignmentColumnName);
            // Walks backwards so that deleting a column does not shift the indexes still to be
            // visited.
            for (int i = this.Data.Columns.Count - 1; i >= 0; --i)
            {
                if (!colNameSet.Contains(this.Data.Columns[i].ColumnName))
                    this.Data.DeleteColumn(this.Data.Columns[i].ColumnName);
            }

            // The alignment column is added or retitled first, with DataViewColumnSortValue.Min as
            // its sort value.
            this.Data.AddOrChangeColumn(AlignmentColumnName, updateTableArgs.DatesColumnTitle.GetReportTitle(), DataViewColumnSortValue.Min);
            foreach (ColumnData column in updateTableArgs.Columns)
            {
                this.Data.AddOrChangeColumn(column.ActualName, column.DisplayName.GetReportTitle(), column.SortValue);
            }

            this.Data.SetRowCount(updateTableArgs.MasterDates.Count);

            TimeZoneInfo timeZone = this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .TimeZone;

            DateFormatInfo dateFmt = this.Services
                .GetServiceOrThrow<IHostSettingsService>()
                .DateFormat;

            int dateColIndex = this.Data.Columns.IndexOf(AlignmentColumnName);
            for (int i = 0; i < updateTableArgs.MasterDates.Count; ++i)
            {
                // Row i receives MasterDates[i], so the rows follow the master dates' order; every
                // date shares the single rollover flag from the arguments.
                this.Data.Rows[i][dateColIndex] = BaseDatumViewModel.CreateXAxisDatum(updateTableArgs.MasterDates[i], updateTableArgs.OverallXAxisType, timeZone, updateTableArgs.HasIntradayData, dateFmt, updateTableArgs.ContainsDayRollover);
            }

            foreach (ColumnData column in updateTableArgs.Columns)
            {
                int colIndex = this.Data.Columns.IndexOf(column.ActualName);
                foreach (CellData cell in column.CellData)
                {
                    // Each cell goes to the row at its XIndex; rows with no cell for this series
                    // stay DBNull from the blanking above or from SetRowCount.
                    this.Data.Rows[cell.XIndex][colIndex] = BaseDatumViewModel.Create(cell.YData, dateFmt, this.GetDecimalPrecision(column.ActualName), Colors.Black, Colors.White);
                }

                // Axis and optional data are keyed by the formatted path, not by the raw
                // ActualName used for the table column.
                this.DataAxis[DataGridEventArgsHelper.FormatPathForDataColumn(column.ActualName)] = column.Axis;
                this._reportViewOptionalDataInfo[DataGridEventArgsHelper.FormatPathForDataColumn(column.ActualName)] = column.ReportViewOptionalData;
            }

            this.Data.EndLoadData();
            OnPropertyChanged(ReportViewOptionalDataInfoPropertyName);
        }
        #endregion


        #region DatumTable Callback
        /// <summary>
        /// Mirrors DatumTable schema events onto ColumnCollection; any event type not handled below
        /// throws.
        /// </summary>
        private void OnDatumTableChanged(object sender, DatumTable.DatumTableEventArgs args)
        {
            if (args is DatumTable.ColumnAddedEventArgs)
            {
                DatumTable.ColumnAddedEventArgs addArgs = (DatumTable.ColumnAddedEventArgs)args;
                SortableDataGridTextColumn column = new SortableDataGridTextColumn(addArgs.SortVal);
                Binding binding = new Binding(addArgs.ColumnAdded.ColumnName);
                column.Binding = binding;
                column.Header = addArgs.ColumnTitle;

                // Inseration sort alg. The default sort is always "DateAxis" which is at index 0, 
                // so always check there first. Otherwise, go through each column, looking for an enum that's bigger than the one that's input.
                // If one's found insert it before, if not, append to the end.
                int i = 0;
                // Inserts before the first column with a greater sort value, so equal values keep
                // their arrival order. Example: with ranks 0, 1, 3, a new rank 2 goes at index 2,
                // and a new rank 1 also goes at index 2, after the existing rank 1.
                for (; i < ColumnCollection.Count; ++i)
                {
                    if (ColumnCollection[i].SortVal > column.SortVal)
                        break;
                }
                ColumnCollection.Insert(i, column);
            }
            else if (args is DatumTable.ColumnChangedEventArgs)
            {
                DatumTable.ColumnChangedEventArgs changeArgs = (DatumTable.ColumnChangedEventArgs)args;
                SortableDataGridTextColumn column = null;
                foreach (SortableDataGridTextColumn col in ColumnCollection)
                {
                    // For now, the binding on the data grid is the column name
                    if ((col.Binding as Binding).Path.Path == changeArgs.ColumnName)
                        column = col;
                }
                column.Header = changeArgs.ColumnTitle;
            }
            else if (args is DatumTable.TableClearedEventArgs)
            {
                this.ColumnCollection.Clear();
            }
            else if (args is DatumTable.ColumnDeletedEventArgs)
            {
                DatumTable.ColumnDeletedEventArgs deleteArgs = (DatumTable.ColumnDeletedEventArgs)args;
                // Removes only the first column bound to the deleted name, then stops.
                for (int i = 0; i < this.ColumnCollection.Count; ++i)
                {
                    // For now, the binding on the data grid is the column name
                    if (((Binding)this.ColumnCollection[i].Binding).Path.Path == deleteArgs.ColumnName)
                    {
                        this.ColumnCollection.RemoveAt(i);
                        return;
                    }
                }
            }
            else if (args is DatumTable.SortedColumnDeletedEventArgs)
            {
                // The view was sorted on the removed column, so the whole table is rebuilt from a
                // fresh load.
                this.RefreshAllData();
            }
            else
            {
                throw new NotImplementedException("DataViewPluginViewModel received an unexpected type of processor event");
            }
        }
        #endregion

        /// <summary>
        /// Empties everything, then asks the dispatcher, through a view-model event, to send the
        /// data again.
        /// </summary>
        internal void RefreshAllData()
        {
            this.OnClear();
            this.RaiseViewModelEvent(this, new RequestRefreshEventArgs());
        }

        /// <summary>
        /// Grid text column that carries the sort value used to order ColumnCollection.
        /// </summary>
        public class SortableDataGridTextColumn : DataGridTextColumn
        {
            public DataViewColumnSortValue SortVal { get; private set; }

            public SortableDataGridTextColumn(DataViewColumnSortValue sortVal)
                : base()
            {
                this.SortVal = sortVal;
            }
        }
    }
}

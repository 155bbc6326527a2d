/*
 * View model behind a chart detail pane. The constructor turns a ChartInfo into bindable lists and
 * precomputes the clipboard formula strings. BuildDataTable then projects ChartDataColumns into a
 * string DataTable for the grid, formatting axis serials as dates and Y values to two decimals.
 * Grid edits flow from ColumnChanged through the buffered writer into ColumnChangedBuffered, which
 * updates ChartDataColumns and pushes whole columns to the chart XML editor. Column deletes push
 * onto _deletedColumns so AddUserDefinedColumn can restore them. The undo handler drives
 * SaveMemento and LoadMemento, all by position in ChartDataColumns, so that list's order must stay
 * aligned with the chart.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Detail.ChartUtilities;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary>
    /// Most chart actions log a sidebar event first and wrap the wrapper or editor call in a
    /// try/catch that logs and swallows the exception, so a failed action leaves the pane open and
    /// unchanged rather than throwing to WPF.
    /// </summary>
    public class ChartInfoViewModel : ViewModelBase
    {
        #region Constructor Implementation

        public ChartInfoViewModel(ChartInfo info, FdsChartSelectionWrapper fdsChartSelectionWrapper)
        {
            TPLogger.LogSidebarEvent("AGiSLaunched");

            // _chartInfo must be set before anything else, because chartFormulaInfo and
            // TemplateVersion read from it.
            _chartInfo = info;

            _deletedColumns = new Stack<ColumnData>();
            chartFormulaInfo = new FormulaInfoViewModel(_chartInfo.ChartFormulas);
            DateFormats = new ObservableCollection<DateFormatViewModel>
            {
                new DateFormatViewModel("MM/DD/YYYY", "{0:MM/dd/yyyy}"),
                new DateFormatViewModel("DD/MM/YYYY", "{0:dd/MM/yyyy}")
            };

            // ChartDataColumns is still null here, so the setter skips BuildDataTable. The table
            // is built lazily on the first ChartDataTable read instead.
            CurrentDateFormatItem = DateFormats[0];

            // Convert ChartCompanyInfo to ChartCompanyInfoViewModel for use in binding
            ChartCompanies = new List<ChartCompanyInfoViewModel>();

            if (info.ChartCompanies != null)
            {
                foreach (var vm in info.ChartCompanies.Select(companyInfo => new ChartCompanyInfoViewModel(companyInfo)))
                {
                    ChartCompanies.Add(vm);
                }
            }

            ChartDataColumns = new List<ChartDataColumn>();
            if (info.ChartData != null)
            {
                foreach (ChartDataColumn column in info.ChartData)
                {
                    // Columns whose ID starts with a custom prefix are rewrapped as user-defined
                    // column types. Later code tells them apart with `is UserDefinedDataColumn` or
                    // `is UserDefinedYDataColumn`, for example to also write template data or to
                    // edit the series header.
                    if (column.ColumnID.StartsWith(_customX))
                    {
                        UserDefinedXDataColumn x = new UserDefinedXDataColumn(column);
                        ChartDataColumns.Add(x);
                    }
                    else if (column.ColumnID.StartsWith(_customY))
                    {
                        UserDefinedYDataColumn y = new UserDefinedYDataColumn(column);
                        ChartDataColumns.Add(y);
                    }
                    else
                    {
                        ChartDataColumns.Add(column);
                    }
                }
            }

            ChartTopProperties = new List<ChartPropertyViewModel>();
            if (info.ChartTopProperties != null)
            {
                foreach (ChartPropertyViewModel vm in info.ChartTopProperties.Select(property => new ChartPropertyViewModel(property)))
                {
                    ChartTopProperties.Add(vm);
                }
            }

            ChartBottomProperties = new List<ChartPropertyViewModel>();
            if (info.ChartBottomProperties != null)
            {
                foreach (ChartPropertyViewModel vm in info.ChartBottomProperties.Select(property => new ChartPropertyViewModel(property)))
                {
                    ChartBottomProperties.Add(vm);
                }
            }

            // LaunchEdit is handed over as a callback, so the references view can open the Edit
            // tab through this view model's wrapper.
            ChartReferences = new ReferencesUsedViewModel(info.ChartReferences, LaunchEdit);

            ChartDataSelected = new ObservableCollection<string>();

            _fdsChartSelectionWrapper = fdsChartSelectionWrapper;

            // create the Chart Editor wrapper object
            _chartEditor = new ChartXmlEditor(_fdsChartSelectionWrapper.FdsChartObject);

            // create the BufferedColumn Writer
            BufferedChartColumnWriter = new BufferedChartColumnWriteEventFirer(ColumnChangedBuffered, 500);

            // build the formula strings used by the copy formula buttons
            try
            {
                // Both strings depend on ChartDataColumns, so they must be built after the column
                // loop above. Either may come back null, which hides the matching copy button. If
                // an exception is thrown, both stay null.
                _formulas = ConstructFormulas();
                _FDSFormulas = ConstructFDSFormulas();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        #endregion

        #region Properties and Fields

        private ChartInfo _chartInfo { get; set; }

        private DateFormatViewModel _currentDateFormatItem { get; set; }

        private ObservableCollection<string> _chartDataSelected { get; set; }

        public FormulaInfoViewModel chartFormulaInfo { get; set; }

        public ObservableCollection<DateFormatViewModel> DateFormats { get; set; }

        public List<ChartDataColumn> ChartDataColumns { get; set; }

        public List<ChartCompanyInfoViewModel> ChartCompanies { get; set; }

        public List<ChartPropertyViewModel> ChartTopProperties { get; set; }

        public List<ChartPropertyViewModel> ChartBottomProperties { get; set; }

        public ReferencesUsedViewModel ChartReferences { get; set; }

        //expose underlying TemplateVersion
        public int TemplateVersion => _chartInfo.TemplateVersion;

        /// <summary>
        /// Backing store for ChartDataTable. It is replaced on every BuildDataTable call rather
        /// than edited in place.
        /// </summary>
        private DataTable _chartDataTable;

        private ICommand _copyDataGridAll;
        private ICommand _copyDataGridSelected;
        private ICommand _copyFormulas;
        private ICommand _copyFDSFormulas;
        private ICommand _launchAnnotCommand;
        private ICommand _addUserDefinedColumnCommand;
        private ICommand _launchEditCommand;
        private ICommand _launchFormatterCommand;
        private ICommand _launchReferenceMgrCommand;
        private ICommand _refreshChartCommand;

        private ICommand _referenceCallbackCommand;
        private ICommand _deleteColumnCommand;

        /// <summary>
        /// Every write to the chart goes through this editor. It is created once from the selected
        /// chart object and kept for the life of the view model.
        /// </summary>
        private ChartXmlEditor _chartEditor;
        private ChartDataUndoRedoHandler _undoRedoHandler;
        /// <summary>
        /// Undo stack for column deletes. DeleteColumn pushes to it, and an undo call to
        /// AddUserDefinedColumn peeks at it and then pops it.
        /// </summary>
        private Stack<ColumnData> _deletedColumns;
        private FdsChartSelectionWrapper _fdsChartSelectionWrapper;

        /// <summary>
        /// Prefixes that mark user-defined columns. New IDs are built as prefix plus "(n)", so the
        /// constructor's StartsWith checks also recognise them.
        /// </summary>
        private readonly string _customX = "CUSTOM X";
        private readonly string _customY = "CUSTOM Y";
        public BufferedChartColumnWriteEventFirer BufferedChartColumnWriter { get; set; }

        public event EventHandler ColumnChangeFinished;
        public event EventHandler ColumnDeleteFinished;
        public event EventHandler ColumnAddFinished;

        public ObservableCollection<string> ChartDataSelected
        {
            get { return _chartDataSelected; }
            set
            {
                _chartDataSelected = value;
                OnPropertyChanged("ChartDataSelected");
            }
        }

        public DateFormatViewModel CurrentDateFormatItem
        {
            get { return _currentDateFormatItem; }
            set
            {
                // Selecting the same format again does nothing, but any real change rebuilds the
                // table so axis cells are reformatted.
                if (_currentDateFormatItem != value)
                {
                    _currentDateFormatItem = value;
                    if (ChartDataColumns != null)
                        BuildDataTable();
                }
                OnPropertyChanged("CurrentDateFormatItem");
            }
        }

        public List<FormulaInfo> ChartFormulas => _chartInfo.ChartFormulas;

        public DataTable ChartDataTable
        {
            get
            {
                // The table is built lazily on first read. Later rebuilds come from edits,
                // deletes, adds and memento loads.
                if (_chartDataTable == null)
                    BuildDataTable();
                return _chartDataTable;
            }
            set
            {
                _chartDataTable = value;
                OnPropertyChanged("ChartDataTable");
            }
        }

        /// <summary>
        /// The undo/redo handler is created on first use and given this view model, so it can call
        /// SaveMemento and LoadMemento back.
        /// </summary>
        public ChartDataUndoRedoHandler UndoRedoHandler => _undoRedoHandler ?? (_undoRedoHandler = new ChartDataUndoRedoHandler(this));

        /// <summary>
        /// This is true only when the host application's name is exactly "Microsoft PowerPoint".
        /// </summary>
        public bool ShouldShowReferenceInfo => Globals.OfficeAppInfo.Name == "Microsoft PowerPoint";

        /// <summary>
        /// Copy datagrid outline
        /// </summary>
        public ICommand CopyDataGridSelected
        {
            get
            {
                // Each command is created on first access and cached, so bindings always get the
                // same instance. The parameter is cast with `as`, so a wrong type reaches the
                // handler as null.
                return _copyDataGridSelected ??
                       (_copyDataGridSelected = new RelayCommand(o => { CopyDataGridSelectedToClipboard((o as IList<DataGridCellInfo>)); }));
            }
        }

        /// <summary>
        /// Copy all formulas in the datagrid outline
        /// </summary>
        public ICommand CopyFormulas
        {
            get { return _copyFormulas ?? (_copyFormulas = new RelayCommand(o => { CopyFormulasToClipboard(); })); }
        }

        /// <summary>
        /// Copy all FDS formulas in the datagrid, in a format that can be pasted into the Excel DF.
        /// </summary>
        public ICommand CopyFDSFormulas
        {
            get { return _copyFDSFormulas ?? (_copyFDSFormulas = new RelayCommand(o => { CopyFDSFormulasToClipboard(); })); }
        }

        /// <summary>
        /// Copy DataGrid contents to clipboard as text
        /// </summary>
        public ICommand CopyDataGridAll
        {
            get
            {
                return _copyDataGridAll ?? (_copyDataGridAll = new RelayCommand(o => { CopyDataGridAllToClipboard((o as ItemCollection)); }));
            }
        }

        /// <summary>
        /// Adds a user defined column
        /// </summary>
        public ICommand AddUserDefinedColumnCommand
        {
            get
            {
                return _addUserDefinedColumnCommand ?? (_addUserDefinedColumnCommand = new RelayCommand(o =>
                {
                    AddUserDefinedColumn(o as string);
                }));
            }
        }

        /// <summary>
        /// Launch the Edit Tab
        /// </summary>
        public ICommand LaunchEditCommand
        {
            get
            {
                return _launchEditCommand ?? (_launchEditCommand = new RelayCommand(o =>
                {
                    LaunchEdit();
                }));
            }
        }

        /// <summary>
        /// Launch the Annotation Tab
        /// </summary>
        public ICommand LaunchAnnotCommand
        {
            get
            {
                return _launchAnnotCommand ?? (_launchAnnotCommand = new RelayCommand(o =>
                {
                    LaunchAnnot();
                }));
            }
        }

        /// <summary>
        /// Launch the Chart Formatter
        /// </summary>
        public ICommand LaunchFormatterCommand
        {
            get
            {
                return _launchFormatterCommand ?? (_launchFormatterCommand = new RelayCommand(o =>
                {
                    LaunchFormatter();
                }));
            }
        }

        /// <summary>
        /// Launch the Reference Manager
        /// </summary>
        public ICommand LaunchReferenceMgrCommand
        {
            get
            {
                return _launchReferenceMgrCommand ?? (_launchReferenceMgrCommand = new RelayCommand(o =>
                {
                    LaunchReferenceMgr();
                }));
            }
        }

        /// <summary>
        /// Refresh the chart
        /// </summary>
        public ICommand RefreshChartCommand
        {
            get
            {
                return _refreshChartCommand ?? (_refreshChartCommand = new RelayCommand(o =>
                {
                    RefreshChart();
                }));
            }
        }

        /// <summary>
        /// Callback for reference change
        /// </summary>
        public ICommand ReferenceCallbackCommand
        {
            get
            {
                return _referenceCallbackCommand ?? (_referenceCallbackCommand = new RelayCommand(o =>
                {
                    // The update information is passed along but ignored by the handler, which
                    // only refreshes the chart.
                    HandleReferenceEvent(o as Utilities.Office.ReferenceManagerWrapper.ReferenceUpdateInformation);
                }));
            }
        }

        public ICommand DeleteColumnCommand
        {
            get
            {
                return _deleteColumnCommand ?? (_deleteColumnCommand = new RelayCommand(o =>
                {
                    // The parameter is expected to be the column ID. DeleteColumn looks it up by
                    // exact match against ChartDataColumns.
                    DeleteColumn(o as string);
                }));
            }
        }

        /// <summary>
        /// Hide copy formulas button if default user chart (to accomodate Template Upgrade and Sector Charts)
        /// </summary>
        public bool CopyFormulasVisibility
        {
            get
            {
                // _formulas is null when ConstructFormulas gave up or threw, and in that case the
                // button is hidden.
                if (string.IsNullOrEmpty(_formulas))
                    return false;

                return true;
            }
        }

        /// <summary>
        /// Hide copy FDS formulas button if default user chart (to accomodate Template Upgrade and Sector Charts)
        /// </summary>
        public bool CopyFDSFormulasVisibility
        {
            get
            {
                if (string.IsNullOrEmpty(_FDSFormulas))
                    return false;

                return true;
            }
        }

        #endregion

        #region Implementation

        private void LaunchEdit()
        {
            TPLogger.LogSidebarEvent("AGEditTabLaunched");
            try
            {
                // Each launcher delegates to the selection wrapper. Any exception is logged and
                // dropped, so a failed launch has no effect on the pane.
                _fdsChartSelectionWrapper.LaunchEditTab();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void HandleReferenceEvent(Utilities.Office.ReferenceManagerWrapper.ReferenceUpdateInformation referenceUpdateInfo)
        {
            RefreshChart();
        }

        private void LaunchAnnot()
        {
            TPLogger.LogSidebarEvent("AGAnnotationsTabLaunched");
            try
            {
                _fdsChartSelectionWrapper.LaunchAnnotationTab();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void LaunchFormatter()
        {
            TPLogger.LogSidebarEvent("ChartFormatterLaunched");
            try
            {
                _fdsChartSelectionWrapper.LaunchFormatter();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private static void LaunchReferenceMgr()
        {
            TPLogger.LogSidebarEvent("ReferenceManagerLaunched");
            try
            {
                // This is the only launcher that doesn't need instance state. It runs the named
                // action through Coi instead of the wrapper.
                Coi.ExecuteCoiAction("Widgets.ReferenceManager");
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        private void RefreshChart()
        {
            TPLogger.LogSidebarEvent("ChartRefreshed");
            try
            {
                _fdsChartSelectionWrapper.RefreshChart();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }
        /// <summary>
        /// Copy the selected cells pasted into a format for excel to the clipboard
        /// </summary>
        /// <param name="list">
        /// The list.
        /// </param>
        private static void CopyDataGridSelectedToClipboard(IList<DataGridCellInfo> list)
        {
            // Cells are expected in row-major order. A new line starts whenever a cell's display
            // index is not greater than the previous one. Example: cells at indexes 0,1,0,1 with
            // values a,b,c,d give "a\tb", a line break, then "c\td".
            TPLogger.LogSidebarEvent("SelectionCopiedFromDataGrid");
            try
            {
                var sb = new StringBuilder();
                var lastColumn = -1;
                var prefix = "";

                foreach (DataGridCellInfo c in list)
                {
                    var row = c.Item as DataRowView;
                    // Cells not backed by a DataRowView are skipped, for example a new-item
                    // placeholder row.
                    if (row == null) continue;
                    // The display index is used directly as the ItemArray index, so the output
                    // assumes the grid columns have not been reordered away from table order.
                    var col = c.Column.DisplayIndex;
                    var item = row.Row.ItemArray[col] as string;
                    if (lastColumn >= col)
                    {
                        sb.AppendLine();
                        prefix = "";
                    }
                    sb.Append(prefix).Append(item);
                    // The tab prefix is set after the first value of each line, so values are
                    // separated by tabs with none leading.
                    if (string.IsNullOrEmpty(prefix)) prefix = "\t";
                    lastColumn = col;
                }

                Clipboard.SetText(sb.ToString());
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// Copy the entire Datagrid's contents pasted into a format for Excel to the clipboard
        /// </summary>
        /// <param name="ic"></param>
        private static void CopyDataGridAllToClipboard(ItemCollection ic)
        {
            TPLogger.LogSidebarEvent("AllCopiedFromDataGrid");
            try
            {
                if (ic == null)
                    return;

                // Only DataView-backed collections are supported. Any other source returns without
                // touching the clipboard.
                DataView dv = ic.SourceCollection as DataView;
                if (dv == null)
                    return;

                var all = new StringBuilder();
                foreach (var col in dv.Table.Columns)
                {
                    all.Append(((DataColumn)col).ColumnName);
                    all.Append("\t");
                }
                // This removes the tab left after the last header name, before the line break is
                // added.
                RemoveExtraCharacter(all);
                all.AppendLine();

                // Each row is joined with tabs. OfType<object> drops null entries from the
                // ItemArray before ToString is called.
                foreach (var row in dv.Cast<DataRowView>()
                    .Where(rv => rv != null && rv.Row != null)
                    .Select(rv => string.Join("\t", rv.Row.ItemArray.OfType<object>().Select(o => o.ToString()).ToArray())))
                {
                    all.Append(row);
                    all.AppendLine();
                }

                // This trims the last character of the whole text after the final row's line
                // break.
                RemoveExtraCharacter(all);
                Clipboard.SetText(all.ToString());
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// The result is the formulas of all columns joined with trailing tabs, or null as soon as
        /// one column has no formula or holds a template placeholder. A null result hides the copy
        /// formulas button.
        /// </summary>
        private string ConstructFormulas()
        {
            var sb = new StringBuilder();

            foreach (var column in ChartDataColumns)
            {
                if (string.IsNullOrEmpty(column.ColumnFormula) || column.ColumnFormula.Contains("<TRANSNAME>"))
                {
                    // Don't bother showing this button if we don't have any formulas or
                    // we get template substitution values coming back...those are never correct
                    return null;
                }
                sb.Append(column.ColumnFormula).Append("\t");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Copy all Datagrid formulas to the clipboard (separated by Tabs)
        /// </summary>
        public void CopyFormulasToClipboard()
        {
            TPLogger.LogSidebarEvent("FormulasCopiedFromDataGrid");
            try
            {
                Clipboard.SetText(_formulas);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        /// <summary>
        /// This limit is compared against the length of the whole =FDS(...) text, wrapper included,
        /// not only the raw formula.
        /// </summary>
        private const int _excelCharacterLimit = 255;


        /// <summary>
        /// The result is two tab-separated lines for Excel: a row of column symbols, then a row of
        /// =FDS formulas. Only columns with a non-empty ColumnID take part, so the two rows line up
        /// cell for cell. It returns null if any included column can't produce a usable formula.
        /// </summary>
        private string ConstructFDSFormulas()
        {
            var sb = new StringBuilder();
            // Build the header FDS Symbols row
            foreach (var column in ChartDataColumns.Where(column => !string.IsNullOrEmpty(column.ColumnID)))
            {
                // A missing symbol still emits a tab, which keeps later symbols above their
                // formulas.
                if (!string.IsNullOrEmpty(column.ColumnSymbol))
                    sb.Append(column.ColumnSymbol).Append("\t");
                else
                    sb.Append("\t");
            }
            sb.AppendLine();

            // Build the FDS formulas row
            foreach (var column in ChartDataColumns.Where(column => !string.IsNullOrEmpty(column.ColumnID)))
            {
                if (!string.IsNullOrEmpty(column.ColumnFormula))
                {
                    string formula = "";
                    // Trailing semicolons are trimmed, then quotes are doubled for Excel string
                    // literals. Example: symbol P and formula a"b; become =FDS("P","a""b").
                    formula = column.ColumnFormula.TrimEnd(';');
                    // Replace all instances of double quote "  with other quote ""
                    formula = formula.Replace("\"", "\"\"");
                    formula = @"=FDS(""" + column.ColumnSymbol + @""",""" + formula + @""")";
                    sb.Append(formula).Append("\t");
                    // The formula is appended before the check. That is harmless because a null
                    // return discards the whole builder.
                    if (formula.Length > _excelCharacterLimit || column.ColumnFormula.Contains("<TRANSNAME>"))
                    {
                        // we hit an edge case and can't use this value.
                        return null;
                    }
                }
                else
                {
                    // we didn't find a proper column
                    return null;
                }
            }

            return sb.ToString();
        }

        /// <summary>
        /// Copy all Datagrid FDS formulas in Excel format to the clipboard (separated by Tabs)
        /// </summary>
        public void CopyFDSFormulasToClipboard()
        {
            TPLogger.LogSidebarEvent("FDSFormulasCopiedFromDataGrid");
            try
            {
                Clipboard.SetText(_FDSFormulas);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }


        #region Chart Edit Methods

        /// <summary>
        /// Both are assigned only in the constructor. They are snapshots of the columns at load and
        /// are not rebuilt after adds or deletes.
        /// </summary>
        private readonly string _formulas;
        private readonly string _FDSFormulas;

        /// <summary>
        /// "CUSTOM X" IDs and axis columns map to "X". Any other column asks the chart editor for
        /// its Y axis type. The result is stored with a deleted column and later chooses which
        /// user-defined class an undo creates.
        /// </summary>
        private string GetColumnType(string columnID, ChartDataColumn column)
        {
            if (columnID.StartsWith("CUSTOM X"))
            {
                return "X";
            }
            else if (column.ColumnType != ChartDataColumnType.Axis)
            {
                return _chartEditor.GetYColumnType(column.ColumnID);
            }
            return "X";
        }

        /// <summary>
        /// Delete the column specified by columnID
        /// columnID is in the form of fieldSymbol [description]
        /// </summary>
        /// <param name="columnID">
        /// The column ID
        /// </param>
        public void DeleteColumn(string columnID)
        {
            try
            {
                // Columns are matched on their full ID string, and the first match wins.
                var index = ChartDataColumns.FindIndex(o => o.ColumnID == columnID);
                var column = ChartDataColumns[index];
                if (column == null) return;

                // The memento captures every cell of the column before anything is removed, so the
                // undo handler can restore its values.
                var memento = buildSeriesCells(index);

                var userCreated = columnID.StartsWith("CUSTOM X") || columnID.StartsWith("CUSTOM Y");
                string columnType = GetColumnType(columnID, column);

                // if the column formula is empty, we just assume it is FDS Estimate because we need to be able to undo
                if (column.ColumnFormula == "")
                {
                    var seriesIndex = index;
                    // Example: a Y column at grid index 3 maps to series 2, because index 0 is the
                    // axis. An X column, or index 0, keeps its index unchanged.
                    if (columnType != "X" && seriesIndex > 0)
                    {
                        // series index is 1 less than col index (because index ignores the axis)
                        seriesIndex -= 1;
                    }
                    column.ColumnFormula = _chartEditor.GetSeriesName(seriesIndex);
                }
                // The original index is kept with the column so that AddUserDefinedColumn can
                // reinsert it at the same position.
                _deletedColumns.Push(new ColumnData(column, index, columnType));


                UndoRedoHandler.DirtyUndoStack(memento, "columnDelete");

                // The column leaves ChartDataColumns before the chart series is deleted and before
                // the table is rebuilt, so the rebuilt grid no longer shows it.
                ChartDataColumns.Remove(column);

                _chartEditor.DeleteSeries(columnID, userCreated);

                BuildDataTable();

                ActivateFdsChart();
                ColumnDeleteFinished?.Invoke(this, EventArgs.Empty);
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// This builds one cell entry per data element of the column at index, header element
        /// included, using that element's current value. DeleteColumn passes the result to the undo
        /// stack as the state to restore.
        /// </summary>
        private ChartDataGridCellChangedDictionary buildSeriesCells(int index)
        {
            var dic = new ChartDataGridCellChangedDictionary();
            var seriesColumn = ChartDataColumns[index];

            if (seriesColumn == null)
                return dic;

            for (var i = 0; i < seriesColumn.DataElements.Count; i++)
            {
                var data = new ChartDataGridCellChanged(seriesColumn.DataElements[i], index, i);
                dic.AddCell(data);
            }

            return dic;
        }

        /// <summary>
        /// Gets the chart data column type
        /// </summary>
        /// <param name="axis"> X, Y, Y2
        /// </param>
        /// <param name="isColumnUndo">Whether the column restores the most recent deletion.</param>
        /// <returns></returns>
        private ChartDataColumnType GetChartDataColumnType(string axis, bool isColumnUndo)
        {
            // just make sure to not hit the null stack
            if (isColumnUndo && _deletedColumns.Count > 0)
            {
                // For an undo restore, the top deleted column's type takes priority over the axis
                // argument.
                return _deletedColumns.Peek().column.ColumnType;
            }
            // For a fresh add, "X" gives an Axis column and any other axis string ("Y", "Y2")
            // gives a Y column.
            return axis == "X" ? ChartDataColumnType.Axis : ChartDataColumnType.Y;
        }


        /// <summary>
        /// With a columnType of "X", "Y" or another value, this adds a new user-defined column. An
        /// empty columnType together with isColumnUndo restores the top column of _deletedColumns
        /// instead. The column is put into ChartDataColumns, the table is rebuilt, and then the
        /// chart element is created or the delete is undone in the editor. ColumnAddFinished fires
        /// only for fresh adds.
        /// </summary>
        public void AddUserDefinedColumn(string columnType, bool isColumnUndo = false)
        {
            TPLogger.LogSidebarEvent("UserDefinedColumnAdded");
            try
            {
                if (_fdsChartSelectionWrapper.FdsChartObject == null)
                    return;

                // default is not undo-ing and the formula is null
                // grab the type and id of the most recently deleted column if
                // this is an undo operation
                var columnID = "";
                // An empty type means a restore, so both the type and the original ID are read
                // from the top deleted column.
                if (columnType == "")
                {
                    columnType = _deletedColumns.Peek().type;
                    columnID = _deletedColumns.Peek().column.ColumnID;
                }

                // Find a new unique columnID
                var columnName = columnType == "X" ? _customX : _customY;

                if (columnID == "")
                {
                    // This tries suffixes from 0 upward until no existing column has the ID.
                    // Example: with "CUSTOM Y(0)" and "CUSTOM Y(1)" present, a new Y column gets
                    // "CUSTOM Y(2)".
                    var i = 0;
                    while (true)
                    {
                        columnID = columnName + "(" + i.ToString() + ")";
                        var id = columnID;
                        // The loop variable is copied into id so the lambda captures this pass's
                        // value.
                        if (ChartDataColumns.All(col => col.ColumnID != id))
                            break;

                        i++;
                    }
                }

                UserDefinedDataColumn c;

                switch (columnType)
                {
                    case "X":
                        // An undo restore takes the deleted column's type (see
                        // GetChartDataColumnType). A fresh add uses the requested axis type.
                        c = new UserDefinedXDataColumn(columnID) { ColumnType = GetChartDataColumnType(columnType, isColumnUndo) };
                        // A new column's formula is initialised from its first data element. For a
                        // restore it is overwritten below with the deleted column's formula.
                        c.ColumnFormula = c.DataElements[0];
                        break;

                    case "Y":
                        c = new UserDefinedYDataColumn(columnID) { ColumnType = GetChartDataColumnType(columnType, isColumnUndo) };
                        c.ColumnFormula = c.DataElements[0];
                        break;

                    default:
                        // Any type other than "X" or "Y" creates a Y2 column.
                        c = new UserDefinedY2DataColumn(columnID) { ColumnType = GetChartDataColumnType(columnType, isColumnUndo) };
                        c.ColumnFormula = c.DataElements[0];
                        break;
                }

                if (isColumnUndo && _deletedColumns.Count > 0)
                {
                    var last = _deletedColumns.Peek();

                    c.ColumnFormula = last.column.ColumnFormula;
                    // A restore goes back to the index it was deleted from. A fresh column is
                    // appended at the end.
                    ChartDataColumns.Insert(last.index, c);
                }
                else
                {
                    ChartDataColumns.Add(c);
                }

                // The table is rebuilt before the chart is changed, so the grid already shows the
                // column if the editor call later throws.
                BuildDataTable();

                if (isColumnUndo && _deletedColumns.Count > 0)
                {
                    // The deleted entry is popped only after the column is back in the list,
                    // because GetChartDataColumnType and the insert above both peek at it.
                    _deletedColumns.Pop();
                    _chartEditor.UndoDelete(columnID);
                }
                else if (!(c is UserDefinedXDataColumn))
                {
                    // This isn't an Undo Operation and the column is a Y one
                    string formula = null;
                    // look for reference axis
                    foreach (var referenceAxis in ChartDataColumns.Where(column => column.DataAxis == ChartDataAxis.ReferenceAxis))
                    {
                        formula = referenceAxis.ColumnID;
                    }
                    ((UserDefinedYDataColumn)c).CreateFdsChartElement(_chartEditor, formula);
                }
                else
                {
                    c.CreateFdsChartElement(_chartEditor);
                }

                ActivateFdsChart();
                if (!isColumnUndo)
                {
                    ColumnAddFinished?.Invoke(this, EventArgs.Empty);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Returns -1 if no column has been deleted
        /// </summary>
        /// <returns></returns>
        public int GetLastDeletedColumnIndex()
        {
            // -1 means there is nothing to restore. Otherwise this is the grid index the next undo
            // restore will insert at.
            if (_deletedColumns.Count == 0)
                return -1;
            return _deletedColumns.Peek().index;
        }

        public int GetColumnCount()
        {
            return ChartDataColumns.Count;
        }

        #endregion

        #region Helper Methods

        /// <summary>
        /// Populate the data table that is used to populate the grid
        /// </summary>
        private void BuildDataTable()
        {
            // The handler is detached from the old table before it is replaced, so edits made
            // while the new table is built and bound don't fire for a table that is no longer
            // shown.
            if (_chartDataTable != null)
            {
                _chartDataTable.ColumnChanged -= ColumnChanged;
            }

            var dataTable = new DataTable();
            try
            {
                var dataColumns = new ObservableCollection<ChartDataColumn>();

                if (ChartDataColumns != null)
                {
                    foreach (var column in ChartDataColumns)
                    {
                        // Columns with no data, or only a header element, are shown as they are.
                        if (column.DataElements == null || column.DataElements.Count <= 1)
                        {
                            dataColumns.Add(column);
                            continue;
                        }

                        // Get our value formatting right based on the column purpose
                        ObservableCollection<string> formatted;
                        switch (column.ColumnType)
                        {
                            case ChartDataColumnType.Axis:
                                // Axis columns hold date serials. These are shown in the current
                                // date format, with element 0, the header, kept as it is.
                                formatted = JulianToDateString(column.DataElements);
                                break;

                            case ChartDataColumnType.Y:
                                // In Y columns, element 0 is the header and is kept. Each later
                                // value that parses as float is shown with two decimals, for
                                // example "3.14159" becomes "3.14". Text that does not parse is
                                // kept as it is.
                                formatted = new ObservableCollection<string> { column.DataElements[0] };
                                for (var i = 1; i < column.DataElements.Count; i++)
                                {
                                    float result;

                                    var cell = float.TryParse(column.DataElements[i], out result)
                                        ? $"{result:0.00}"
                                        : column.DataElements[i];

                                    formatted.Add(cell);
                                }
                                break;

                            // Any other column type is shown unformatted.
                            default:
                                dataColumns.Add(column);
                                continue;
                        }

                        // A formatted copy is shown for axis and Y columns, so the stored values
                        // in ChartDataColumns (axis serials, full-precision Y values) stay
                        // unchanged.
                        dataColumns.Add(new ChartDataColumn
                        {
                            ColumnID = column.ColumnID,
                            ColumnFormula = column.ColumnFormula,
                            ColumnType = column.ColumnType,
                            DataElements = formatted
                        });
                    }
                }

                var dataElements = new List<ObservableCollection<string>>();
                foreach (var column in dataColumns)
                {
                    // Every grid column is a string column named by ColumnID. Row 0 holds element
                    // 0, so grid row i matches DataElements[i].
                    var c = new DataColumn
                    {
                        DataType = Type.GetType("System.String"),
                        ColumnName = column.ColumnID
                    };
                    try
                    {
                        // A duplicate ColumnID makes Add throw. That column is logged and skipped,
                        // and its elements are not added, so dataElements stays aligned with the
                        // table's columns.
                        dataTable.Columns.Add(c);
                        dataElements.Add(column.DataElements ?? new ObservableCollection<string>());
                    }
                    catch (Exception e)
                    {
                        TPLogger.Error(e);
                    }
                }

                // The row count is the longest column. Shorter columns are padded with "".
                // Example: columns of 3 and 5 elements give 5 rows, and the first column's last
                // two cells are empty.
                var maxRows = dataElements.Aggregate(0, (current, column) => column.Count > current ? column.Count : current);

                for (var i = 0; i < maxRows; i++)
                {
                    var row = new string[dataElements.Count];
                    for (var j = 0; j < dataElements.Count; j++)
                    {
                        row[j] = i >= dataElements[j].Count ? "" : dataElements[j][i];
                    }
                    dataTable.Rows.Add(row);
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }

            // This goes through the property setter so the view is notified. The new table is
            // assigned even if building it threw part way.
            ChartDataTable = dataTable;

            if (_chartDataTable != null)
            {
                // The edit handler is attached only after the table has been filled, so adding the
                // rows above raised no change events.
                _chartDataTable.ColumnChanged += ColumnChanged;
            }
        }

        /// <summary>
        /// Handler for the cell change events that buffers the changes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ColumnChanged(object sender, DataColumnChangeEventArgs e)
        {
            // This maps a grid edit to a column index in ChartDataColumns and a row index that
            // matches DataElements, then hands it to the buffered writer.
            var columnIndex = -1;
            var rowIndex = ChartDataTable.Rows.IndexOf(e.Row);
            // A row not yet in the table is a new grid row. A non-empty value gets the next row
            // index. An empty value on such a row is ignored.
            if (rowIndex == -1 && (e.ProposedValue as string) != "")
            {
                // This is a new addition to the chart data
                rowIndex = ChartDataTable.Rows.Count;
            }
            else if (rowIndex == -1)
            {
                return;
            }

            var column = e.Column;

            // The column is found by name rather than table position, because skipped duplicate
            // columns can make table positions differ from list positions.
            for (var i = 0; i < ChartDataColumns.Count; i++)
            {
                var c = ChartDataColumns[i];
                if (column.ColumnName != c.ColumnID) continue;
                columnIndex = i;
                break;
            }

            if (columnIndex < 0 || rowIndex < 0)
            {
                return;
            }

            // Convert Date strings into Julian format strings
            var proposedValue = e.ProposedValue as string;
            // if the column type is Axis (aka Date) and a value other than "" is entered
            if (ChartDataColumns[columnIndex].ColumnType == ChartDataColumnType.Axis && proposedValue != null && proposedValue.IndexOf('/') > -1)
            {
                var processedProposedValue = DateStringToJulian(proposedValue);
                if (processedProposedValue != "")
                {
                    proposedValue = processedProposedValue;
                }
            }

            BufferedChartColumnWriter.FireEvent(this, new BufferedChartCellChangedEventArgs(proposedValue, columnIndex, rowIndex));
        }

        /// <summary>
        /// Buffered ColumnChanged Write Method
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ColumnChangedBuffered(object sender, EventArgs e)
        {
            // This applies a batch of buffered cell changes, or a memento replay, to
            // ChartDataColumns and the chart. It writes whole columns to the editor.
            try
            {
                var args = e as BufferedChartCellChangedCollectionEventArgs;
                if (args == null)
                {
                    return;
                }

                // Only dirty the list when we have a valid change that comes from this event
                if (args.ShouldDirtyUndo)
                {
                    UndoRedoHandler.DirtyUndoStack(args.Cells, "cellChange");
                }

                // Cells are grouped by column index. The editor write, chart activation and
                // ColumnChangeFinished happen once per changed column, not once per cell.
                foreach (var col in args.Cells.Cells)
                {
                    var columnIndex = col.Key;

                    if (columnIndex < 0) { return; }

                    var column = ChartDataColumns[columnIndex];

                    if (column == null) return;
                    var elements = column.DataElements;
                    foreach (var cell in col.Value)
                    {
                        // Row 0 of a user-defined Y column is its series header, so it is renamed
                        // through the editor instead of being written into the elements.
                        if (cell.RowIndex == 0 && column is UserDefinedYDataColumn)
                        {
                            (column as UserDefinedYDataColumn).EditSeriesHeader(_chartEditor, cell.ProposedValue);
                        }
                        else
                        {
                            if (elements.Count <= cell.RowIndex)
                            {
                                // The list is padded so the target index exists. Example: 4
                                // elements and RowIndex 6 add three "" entries, giving 7, before
                                // index 6 is set.
                                while (elements.Count <= cell.RowIndex)
                                {
                                    elements.Add("");
                                }
                            }
                            elements[cell.RowIndex] = cell.ProposedValue; // proposed value will always be a string
                        }
                    }

                    column.DataElements = elements;
                    _chartEditor.EditChartDataElement(column.ColumnID, column.DataElements.ToArray());
                    // User-defined columns are also written to the template data, not only the
                    // chart data.
                    if (column is UserDefinedDataColumn)
                    {
                        _chartEditor.EditTemplateDataElement(column.ColumnID, column.DataElements.ToArray());
                    }

                    ActivateFdsChart();
                    ColumnChangeFinished?.Invoke(this, EventArgs.Empty);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Saves the state of the current Datagrid
        /// </summary>
        /// <returns></returns>
        public ChartDataMemento SaveMemento(ChartDataGridCellChangedDictionary cellDictionary)
        {
            // For each cell in the dictionary, this records the value it has now, or "" if the row
            // is beyond the column's end. Calling it before a change is applied gives the state to
            // return to. Indexes refer to positions in ChartDataColumns at the time of the call.
            var cells = new ChartDataGridCellChangedDictionary();
            // build the state at the time of the event
            foreach (var columns in cellDictionary.Cells)
            {
                foreach (var c in columns.Value)
                {
                    var column = ChartDataColumns[c.ColumnIndex];
                    var before = "";
                    if (column.DataElements.Count - 1 >= c.RowIndex)
                    {
                        before = column.DataElements[c.RowIndex];
                    }

                    var cell = new ChartDataGridCellChanged(before, c.ColumnIndex, c.RowIndex);
                    cells.AddCell(cell);
                }
            }
            return new ChartDataMemento(cells);
        }

        /// <summary>
        /// Loads the state from the current memento
        /// </summary>
        /// <param name="memento"></param>
        public void LoadMemento(ChartDataMemento memento)
        {
            // A null memento is ignored, which leaves the data and the grid unchanged.
            if (memento == null)
                return;

            var args = new BufferedChartCellChangedCollectionEventArgs { Cells = memento.State, ShouldDirtyUndo = false };

            ColumnChangedBuffered(this, args);
            // ColumnChangedBuffered updates ChartDataColumns and the chart but not the DataTable,
            // so the grid is rebuilt here to show the restored values.
            BuildDataTable();
        }

        /// <summary>
        /// Convert the juilian date value to the string in the date format
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        private ObservableCollection<string> JulianToDateString(ObservableCollection<string> values)
        {
            var ret = new ObservableCollection<string>();
            // Without a selected format, this returns an empty list, which leaves the axis column
            // with no cells.
            if (CurrentDateFormatItem == null)
            {
                return ret;
            }

            try
            {
                // A list with fewer than two elements has no values after the header, so an empty
                // list is returned.
                if (values == null || values.Count < 2)
                {
                    return ret;
                }

                ret.Add(values[0]);
                foreach (var value in new ObservableCollection<string>(values.Skip(1)))
                {
                    try
                    {
                        int intValue;
                        // Only whole numbers are treated as date serials. Decimal serials and
                        // other text are passed through unchanged.
                        if (!int.TryParse(value, out intValue))
                        {
                            // this column might be a list of years, so just return the value if false
                            ret.Add(value);
                        }
                        else
                        {
                            // The serial is a day count from the code's base date. Example: 3
                            // gives 01/02/1900 in MM/DD/YYYY and 02/01/1900 in DD/MM/YYYY.
                            var dt = new DateTime(1899, 12, 30).AddDays(intValue);
                            // A failure on one value is logged and that value is left out of the
                            // result. That shortens the column, and the grid pads the shortfall
                            // with "".
                            ret.Add(string.Format(CurrentDateFormatItem.Output, dt));
                        }
                    }
                    catch (Exception e)
                    {
                        TPLogger.Error(e);
                    }
                }
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
            return ret;
        }

        /// <summary>
        /// Convert the date to its integer julian version
        /// </summary>
        /// <param name="dateString"></param>
        /// <returns>Returns a string containing the converted value if parsed, else returns the original string.</returns>
        private string DateStringToJulian(string dateString)
        {
            if (!string.IsNullOrEmpty(dateString))
            {
                try
                {
                    var parsedDate = DateTime.MinValue;

                    // The day-first format parses with the fr-FR culture so "02/01/1900" is read
                    // day first. The default format uses the current culture.
                    var isDateValid = CurrentDateFormatItem.Output == "{0:dd/MM/yyyy}"
                        ? DateTime.TryParse(dateString, new CultureInfo("fr-FR", false), DateTimeStyles.None, out parsedDate)
                        : DateTime.TryParse(dateString, out parsedDate);

                    // The OLE Automation date is turned into text. A date at midnight gives a
                    // whole number, for example "3", which JulianToDateString can read back.
                    return isDateValid
                        ? parsedDate.ToOADate().ToString()
                        : dateString;
                }
                catch (Exception e)
                {
                    TPLogger.Error(e);
                }
            }
            return dateString;
        }

        /// <summary>
        /// Removes the extra character.
        /// </summary>
        /// <param name="all">All.</param>
        private static void RemoveExtraCharacter(StringBuilder all)
        {
            // Only text longer than one character is trimmed, so a single-character builder is
            // left as it is.
            if (all.Length > 1)
            {
                all.Remove(all.Length - 1, 1);
            }
        }
        #endregion

        private void ActivateFdsChart()
        {
            // This is called after every chart edit, delete and add.
            _fdsChartSelectionWrapper.ActivateFdsChart();
        }

        #endregion
    }
}

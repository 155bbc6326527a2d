/*
 * Builds and maintains the editing state for the index breakdown dialog, with formula columns,
 * identifier lines and grouping choices, and copies it back into an OptIndexBreakdown. Load copies
 * the caller's settings and grouping lists, builds the line and column collections, and then
 * selects the current grouping. The formula bar edits LsColumns through IFormulaBarViewModel.
 * RefreshLsColumns keeps the edits by writing LsColumns back into the option before rebuilding the
 * view from it. Settings notifications for excelOutput, reference and a sector SubGrouping feed
 * SettingsPropertyChanged, which rebuilds both lists and raises the dependent UI notifications.
 * Save, called from OnUniniDlg only when bIsValid, writes columns, sector code and custom grouping
 * back.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.UI.Controls;
using static BelreVo.QRLib.UI.Controls.FormulaBar;
using System;
using System.Timers;
using BelreVo.QRLib.Data;

namespace QuickReportUI
{
    class IDXB_ViewModel : DlgOption_ViewModel, IFormulaBarViewModel
    {
        /// <summary>
        /// The base constructor receives the option and mode, and reportOpt is later cast back to
        /// OptIndexBreakdown. Subscribing here lets later changes to excelOutput or reference
        /// rebuild the grid.
        /// </summary>
        public IDXB_ViewModel(OptIndexBreakdown optIndexBreakdown, InvokeMode invokeMode)
            : base(optIndexBreakdown, invokeMode)
        {
            optIndexBreakdown.settings.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(SettingsPropertyChanged);
        }

        public override string HelpLinkKeyword()
        { return "IDXB_HelpLink"; }

        // Load caller supplied parameters into dialog
        public bool Load(OptIndexBreakdown optIndexBreakdown)
        {
            // Settings must be assigned first because FillLsLines, FillLsColumns and the Grouping
            // lookup all read it.
            settings = optIndexBreakdown.settings;

            foreach (var grouping in optIndexBreakdown.Groupings)
                LsGroupings.Add(new Grouping() { CodeOr = (eCodeOr)grouping.code, Name = grouping.name });
            foreach (var groupingsector in optIndexBreakdown.SectorGroupings)
                LsGroupingsSector.Add(new Grouping() { CodeOrInt = groupingsector.code, Name = groupingsector.name });

            FillLsLines();
            FillLsColumns();

            // This falls back to the first grouping when none matches settings.codeOr. The
            // Grouping setter writes codeOr back and calls RefreshLsColumns, which rebuilds the
            // columns that were just filled.
            Grouping = LsGroupings.FirstOrDefault(g => g.CodeOr == settings.codeOr) ?? LsGroupings[0];
            var custom = LsGroupings.First(g => g.CodeOr == eCodeOr.eCustom);
            if (custom != null)
            {
                // The custom grouping keeps its own column, which holds the saved custom formula.
                // Save later reads GroupingColumn.Formula back into settings.customgrouping.
                custom.Column = GroupingColumn;
                GroupingColumn.Formula = settings.customgrouping;
                // The GroupingColumn setter does not store its value. This assignment only raises
                // the Grouping and RibbonText notifications and reassigns Grouping.SubGrouping to
                // itself.
                GroupingColumn = null;
            }
            var sector = LsGroupings.First(g => g.CodeOr == eCodeOr.eSector);
            if (sector != null)
            {
                if (sector.SubGrouping == null)
                {
                    sector.SubGrouping = LsGroupingsSector.First(gs => gs.CodeOrInt == settings.codeSector);
                    // Listening to the sector grouping lets a later SubGrouping change refresh
                    // RibbonText through SettingsPropertyChanged.
                    sector.PropertyChanged += new PropertyChangedEventHandler(SettingsPropertyChanged);
                }
            }

            OnPropertyChanged("Grouping");
            OnPropertyChanged("excelOutput");
            // Calling the handler directly replays an excelOutput change, so the columns and lines
            // are rebuilt and the canvas, formula bar and statistics notifications fire for the
            // loaded output mode.
            SettingsPropertyChanged(null, new PropertyChangedEventArgs("excelOutput"));

            OnPropertyChanged("OnLoadSettings");
            return true;
        }

        public bool GetReportOptions(ref System.Collections.Generic.Dictionary<string, string> reportOptions, FormulaBar formulabar)
        {
            // The dictionary is emptied, so currency is the only option the caller gets back.
            reportOptions.Clear();
            reportOptions.Add("currency", Identifier.FdsCurrencyId(settings.currency));
            return true;
        }

        // Save the user changes to the caller information
        public bool Save(ref ReportOpt reportOpt)
        {
            if ((reportOpt as OptIndexBreakdown) == null) { return false; };
            var idxb = reportOpt as OptIndexBreakdown;

            // bFixLabel is true here, so under company grouping each saved formula takes the label
            // shown in its column.
            FillOptLsColumns(idxb, true);
            var sector = LsGroupings.First(g => g.CodeOr == eCodeOr.eSector);
            if (sector != null)
            {
                if (sector.SubGrouping != null)
                    settings.codeSector = sector.SubGrouping.CodeOrInt;
            }
            settings.customgrouping = GroupingColumn.Formula;
            idxb.settings = settings;

            return true;
        }


        /// <summary>
        /// The column grid is padded with empty columns up to this count.
        /// </summary>
        private int ColumnsCountMin()
        { return 12; }

        public bool FillLsColumns()
        {
            OptIndexBreakdown idxb = OptIndexBreakdown();
            LsColumns.Clear();

            // The column order is: an optional rank column, one column per formula, and then, for
            // Report output, the equity column followed by a separator and the reference column
            // when a valid reference exists. For example, Report output with a ranked grouping, 3
            // formulas and a reference gives 1+3+1+2 = 7 columns plus 5 padding columns.
            if (settings.excelOutput == ExcelOutput.Report && Grouping.HasRank())
                LsColumns.Add(new IDXBColumn() { Rank = true });

            foreach (var f in idxb.LsColumn)
            {
                LsColumns.Add(new IDXBColumn() { Formula = f, HasGrouping = !(Grouping.CodeOr == eCodeOr.eCompany) });
                var column = LsColumns.Last();
                // Add stat method name to column label
                if (settings.codeOr == eCodeOr.eCompany)
                {
                    if (column.Formula.statsmethod != eStatsMethod.eNone)
                    {
                        string statslabel = BelreVo.QRLib.UI.FormulaSelectionState.Metadata.StatisticsLabel(column.Formula.statsmethod, false);
                        // The statistic label is appended only if the label does not already
                        // contain it, so rebuilding the columns repeatedly does not stack
                        // duplicate suffixes.
                        if (column.Formula.label.IndexOf(statslabel) == -1)
                            column.Formula.label += BelreVo.QRLib.UI.FormulaSelectionState.Metadata.StatisticsLabel(column.Formula.statsmethod, false);
                    }
                }
            }

            // Table output stores the Equity and Compare to hidden in the formula bar so that the proper currency can be fetched
            if (settings.excelOutput == ExcelOutput.Report)
            {
                LsColumns.Add(new IDXBColumn() { Identifier = settings.equity, HasGrouping = !(Grouping.CodeOr == eCodeOr.eCompany) });
                if (Identifier.IsValid(settings.reference))
                {
                    LsColumns.Add(new IDXBColumn() { Separator = true });
                    LsColumns.Add(new IDXBColumn() { Identifier = settings.reference, HasGrouping = !(Grouping.CodeOr == eCodeOr.eCompany) });
                }
            }

            int count = ColumnsCountMin() - LsColumns.Count;
            for (int i = 0; i < count; ++i)
            {
                LsColumns.Add(new IDXBColumn());
            }

            // The index counts formula columns only, starting at 0. It is -1 when there are no
            // formulas.
            LsColumnsMaxIndex = idxb.LsColumn.Count - 1;

            return true;
        }

        private bool FillOptLsColumns(OptIndexBreakdown optIndexBreakdown, bool bFixLabel = false)
        {
            // The option's formula list is replaced wholesale. Only columns whose Formula is set
            // and whose type is not eUndefined are copied back.
            optIndexBreakdown.LsColumn.Clear();
            foreach (var column in LsColumns)
            {
                if (column.Formula != null)
                {
                    if (column.Formula.type != Formula.eFormulatype.eUndefined)
                    {
                        optIndexBreakdown.LsColumn.Add(column.Formula);
                        if (bFixLabel && (Grouping.CodeOr == eCodeOr.eCompany))
                            optIndexBreakdown.LsColumn.Last().label = column.label;
                    }
                }
            }
            return true;
        }

        public bool RefreshLsColumns()
        {
            // Columns are written to the option before it is read back, so edits made in the grid
            // survive the rebuild.
            FillOptLsColumns(OptIndexBreakdown(), false);
            return FillLsColumns();
        }

        private int LinesCountMin()
        { return 24; }

        /// <summary>
        /// Equity and reference appear as lines only for non-Report output. For Report output they
        /// appear as columns instead, and the lines hold only padding.
        /// </summary>
        public bool FillLsLines()
        {
            LsIdentifiers.Clear();
            if (settings.excelOutput != ExcelOutput.Report)
            {
                LsIdentifiers.Add(settings.equity);
                if (Identifier.IsValid(settings.reference))
                    LsIdentifiers.Add(settings.reference);
            }
            PadLsIdentifiers();
            return true;
        }

        private bool IsDummy(Identifier id)
        {
            // Padding lines are recognised by the dummyID prefix on their id.
            return id != null && id.id != null && id.id.StartsWith(dummyID);
        }

        public bool PadLsIdentifiers()
        {
            int count = LsIdentifiers.Count;
            for (int i = count - 1; i > 0 && IsDummy(LsIdentifiers[i]); --i) { }
            // Add dummy lines
            for (int i = count; i < LinesCountMin(); ++i)
            {
                LsIdentifiers.Add(new Identifier() { id = dummyID + i.ToString(), name = " " });
            }
            return true;
        }

        public OptIndexBreakdown OptIndexBreakdown()
        {
            return reportOpt as OptIndexBreakdown;
        }

        public override void OnUniniDlg()
        {
            // Changes reach the caller's option only when the dialog is marked valid.
            if (bIsValid)
            {
                Save(ref reportOpt);
            }
        }


        // ========================================================
        // Properties
        // ========================================================


        // settings
        private OptIndexBreakdown.Settings _settings = new OptIndexBreakdown.Settings();
        public OptIndexBreakdown.Settings settings
        {
            get { return _settings; }
            set
            {
                // The setter does not move the PropertyChanged subscription made in the
                // constructor to the new Settings object.
                _settings = value;
                OnPropertyChanged("settings");
                OnPropertyChanged("RibbonText");
            }
        }

        /// <summary>
        /// Clamps an insert or remove position so that it skips the leading rank column and the
        /// trailing reference column. For example, with 12 columns, a ranked grouping and a valid
        /// reference, the range is 1 to 10.
        /// </summary>
        private int ValidIndex(int index)
        {
            int inf = 0;
            if (Grouping.HasRank())
                inf = 1;
            int max = LsColumns.Count - 1;
            if (Identifier.IsValid(settings.reference))
                --max;
            if (index < inf)
                return inf;
            else if (index > max)
                return max;
            else
                return index;
        }

        // Warning maximum 8 formulas
        private static System.Timers.Timer warningTimer;
        private bool _popupWarningOpen;
        public bool popupWarningOpen
        {
            get { return _popupWarningOpen; }
            set
            {
                _popupWarningOpen = value;
                OnPropertyChanged("popupWarningOpen");
            }
        }

        // FormulaBar

        #region IFormulaBarViewModel

        bool IFormulaBarViewModel.IsTransposed()
        {
            return false;
        }

        string IFormulaBarViewModel.GetOptKeyword()
        { return reportOpt.keyword; }
        /// <summary>
        /// The rank column is counted as well, matching the rank column that FillLsColumns puts in
        /// LsColumns.
        /// </summary>
        int IFormulaBarViewModel.GetOptLsColumnsCount()
        { return OptIndexBreakdown().LsColumn.Count + (Grouping.HasRank() ? 1 : 0); }

        void IFormulaBarViewModel.InsertColumn(int index, Formula formula)
        {
            // The count comes from the option's list, which reflects the last sync from LsColumns
            // and not any insertions made since. Even when the warning shows, the column is still
            // inserted.
            if (OptIndexBreakdown().LsColumn.Count >= 8)
            {
                popupWarningOpen = true;
                // Each timer fires once after 3000 ms, hides the popup and disposes itself.
                // System.Timers.Timer raises Elapsed on a thread-pool thread unless a
                // SynchronizingObject is set.
                warningTimer = new System.Timers.Timer(3000);
                warningTimer.Elapsed += (object o, ElapsedEventArgs e) =>
                {
                    popupWarningOpen = false;
                    ((System.Timers.Timer)o).Dispose();
                };
                warningTimer.Enabled = true;
            }

            LsColumns.Insert(ValidIndex(index), new IDXBColumn() { Formula = formula, HasGrouping = !(Grouping.CodeOr == eCodeOr.eCompany) });
        }
        void IFormulaBarViewModel.ModifyColumn(int index, Formula formula)
        { LsColumns[index] = new IDXBColumn() { Formula = formula, HasGrouping = !(Grouping.CodeOr == eCodeOr.eCompany) }; }
        Formula IFormulaBarViewModel.GetFormula(object o)
        {
            if (o is IDXBColumn)
                return (o as IDXBColumn).Formula;
            else
                return null;
        }
        void IFormulaBarViewModel.RemoveColumnAt(int index)
        {
            // An index outside the valid range is ignored rather than clamped, so the rank and
            // reference columns cannot be removed this way.
            if (ValidIndex(index) == index)
                LsColumns.RemoveAt(index);
        }
        void IFormulaBarViewModel.ClearLsColumns()
        { LsColumns.Clear(); }
        void IFormulaBarViewModel.RefreshLsColumns()
        { RefreshLsColumns(); }

        int _lsColumnsMaxIndex;
        public int LsColumnsMaxIndex
        {
            get { return _lsColumnsMaxIndex; }
            set
            {
                _lsColumnsMaxIndex = value;
                OnPropertyChanged("lsColumnsMaxIndex");
            }
        }

        ObservableCollection<IDXBColumn> ls_columns = new ObservableCollection<IDXBColumn>();
        public ObservableCollection<IDXBColumn> LsColumns
        {
            get { return ls_columns; }
        }

        #endregion

        // lines
        ObservableCollection<Identifier> ls_identifiers = new ObservableCollection<Identifier>();
        public ObservableCollection<Identifier> LsIdentifiers
        {
            get { return ls_identifiers; }
        }

        ObservableCollection<Grouping> ls_groupings = new ObservableCollection<Grouping>();
        public ObservableCollection<Grouping> LsGroupings
        {
            get { return ls_groupings; }
        }

        ObservableCollection<Grouping> ls_groupingsSector = new ObservableCollection<Grouping>();
        public ObservableCollection<Grouping> LsGroupingsSector
        {
            get { return ls_groupingsSector; }
        }

        // Comparison
        Grouping _grouping = new Grouping();
        public Grouping Grouping
        {
            get { return _grouping; }
            set
            {
                _grouping = value;
                // Selecting a grouping also stores its code in settings and rebuilds the columns,
                // because the rank column, HasGrouping and label suffixes depend on it.
                settings.codeOr = value.CodeOr;
                OnPropertyChanged("Grouping");
                OnPropertyChanged("RibbonText");
                OnPropertyChanged("FormulaBarEnabled");
                OnPropertyChanged("StatisticsEnabled");
                RefreshLsColumns();
            }
        }

        private IDXBColumn groupingcolumn = new IDXBColumn();

        public IDXBColumn GroupingColumn
        {
            get { return groupingcolumn; }
            set
            {
                OnPropertyChanged("Grouping");
                OnPropertyChanged("RibbonText");
                Grouping.SubGrouping = Grouping.SubGrouping;
            }
        }

        /// <summary>
        ///  If Table
        ///     no text
        ///  Else if Compare To is set
        ///     Comparison by [Property] of [Equity] vs [Compare To]
        ///  Else
        ///     Bar Chart / Pie Chart by [Property] for [Equity]
        /// </summary>
        public string RibbonText
        {
            get
            {
                // For example, chart output with equity "A", no reference and a grouping labelled
                // "Sector" gives "Bar Chart by Sector for A". Any output other than Chart or
                // Report yields "Pie Chart".
                if (settings.excelOutput == ExcelOutput.Report)
                    return "";

                if (!Identifier.IsValid(settings.equity))
                    return "";

                if (Identifier.IsValid(settings.reference))
                    return string.Format("Comparison by {0} of {1} vs {2}", Grouping.ribbonlabel,
                        settings.equity.name, settings.reference.name);

                string charttype = ((settings.excelOutput == ExcelOutput.Chart) ? "Bar Chart" : "Pie Chart");
                return string.Format("{0} by {1} for {2}", charttype, Grouping.ribbonlabel, settings.equity.name);
            }
        }

        public bool SwapButtonEnabled
        {
            get
            {
                return Identifier.IsValid(settings.reference);
            }
        }

        public string SwapButtonToolTip
        {
            get
            {
                if (!SwapButtonEnabled)
                    return "Use ‘Compare To’ field to select a reference to be able to reverse order of the identifiers";
                else
                    return null;
            }
        }

        public double CanvasHeight
        { get { return ((settings.excelOutput == ExcelOutput.Report ? 230 : 280) - (40)); } }
        public double CanvasWidth
        { get { return 450; } }
        public double CanvasTop
        { get { return settings.excelOutput == ExcelOutput.Report ? 10 : -40; } }
        public double CanvasLeft
        { get { return 20; } }
        public bool FormulaBarEnabled
        { get { return (settings.excelOutput == ExcelOutput.Report || (Grouping.CodeOr == eCodeOr.eCustom)); } }
        public bool StatisticsEnabled
        { get { return settings.excelOutput != ExcelOutput.Report ? Grouping.CodeOr != eCodeOr.eCustom : Grouping.CodeOr != eCodeOr.eCompany; } }
        private void SettingsPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Both excelOutput and reference change which columns and lines exist, so both lists
            // are rebuilt before their dependent properties are announced.
            if ((e.PropertyName == "excelOutput") || (e.PropertyName == "reference"))
            {
                RefreshLsColumns();
                FillLsLines();
                OnPropertyChanged("RibbonText");
                OnPropertyChanged("SwapButtonEnabled");
                OnPropertyChanged("SwapButtonToolTip");
            }
            if (e.PropertyName == "excelOutput")
            {
                OnPropertyChanged("CanvasHeight");
                OnPropertyChanged("CanvasWidth");
                OnPropertyChanged("CanvasTop");
                OnPropertyChanged("CanvasLeft");
                OnPropertyChanged("FormulaBarEnabled");
                OnPropertyChanged("StatisticsEnabled");
            }
            if (e.PropertyName == "SubGrouping")
            {
                OnPropertyChanged("RibbonText");
            }
        }
        /// <summary>
        /// Prefix for the ids of padding lines, which IsDummy tests for.
        /// </summary>
        static string dummyID = "dummy";
    }
}

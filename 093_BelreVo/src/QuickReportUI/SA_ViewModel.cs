/*
 * View model of the series-analysis options dialog: it keeps a Settings object, a grid of
 * data-item columns and a list of period row labels, and rebuilds both lists when settings change.
 * Columns edited in the grid are copied back to the OptSeriesAnalysis option by RefreshLsColumns,
 * which then rebuilds the grid from the option, so the option holds only real columns while the
 * grid is padded with blank rows. SettingsPropertyChanged reacts to each named setting,
 * recomputing the date range, keeping the base-100, indexing, double-scale and time-axis flags
 * consistent, and refreshing rows or columns. Load must run after construction to adopt the
 * option's settings and fill both lists; Save and GetReportOptions read the current settings back
 * out.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI.Controls;
using static BelreVo.QRLib.UI.Controls.FormulaBar;
using System.Windows;
using System.Windows.Interop;

namespace QuickReportUI
{
    class SA_ViewModel : DlgOption_ViewModel, IFormulaBarViewModel
    {
        /// <summary>
        /// Settings being edited; Load replaces them with the settings of the option it receives,
        /// and Save writes them back to the option.
        /// </summary>
        OptSeriesAnalysis.Settings _settings = new OptSeriesAnalysis.Settings();

        /// <summary>
        /// Grid rows for data items: real columns first, then placeholder rows with an undefined
        /// formula up to ColumnsCountMin.
        /// </summary>
        ObservableCollection<SAColumn> ls_columns = new ObservableCollection<SAColumn>();
        /// <summary>
        /// Period labels shown as table rows, rebuilt by SetLsPeriod and padded with blank labels
        /// up to LinesCountMin.
        /// </summary>
        ObservableCollection<PeriodString> ls_lines = new ObservableCollection<PeriodString>();
        ObservableCollection<DateSlice> ls_dateslice = new ObservableCollection<DateSlice>();

        /// <summary>
        /// Dialog whose saColumns selection is read, and restored around column rebuilds.
        /// </summary>
        SA_dialog sa_dialog;

        /// <summary>
        /// Holds the latest warning timer; each call of DisplayWarningMessage that opens the popup
        /// replaces it.
        /// </summary>
        static System.Timers.Timer warningTimer;
        private bool _popupWarningOpen = false;

        /// <summary>
        /// True only while SettingsPropertyChanged writes dateMax and dateMin for a new period
        /// slice.
        /// </summary>
        public bool disablePeriodSliceChange = false;

        /// <summary>
        /// Whether the base-100 date matched dateMin or dateMax at the last UpdateBase100Vars; when
        /// a period change moves the range, a matched base-100 date follows that bound instead of
        /// being clamped.
        /// </summary>
        bool isBase100AtMin = false;
        bool isBase100AtMax = false;
        /// <summary>
        /// True only while UpdateBase100Vars writes a clamped dateBase100.
        /// </summary>
        public bool disableBase100Change = false;
        /// <summary>
        /// Index of the last real column in the option, -1 when there is none.
        /// </summary>
        private int _lsColumnsMaxIndex;

        /// <summary>
        /// Identifier given to columns inserted or modified through the formula bar.
        /// </summary>
        private Identifier _identifier = null;

        public bool _finishIsEnabled = true;
        public String _finishToolTip = "";

        public bool _doubleScale = false;
        public bool _doubleScaleEnabled = false;

        //function called when the model is initialized
        public SA_ViewModel(OptSeriesAnalysis optSeriesAnalysis, InvokeMode invokeMode, SA_dialog sa_dialog_) : base(optSeriesAnalysis, invokeMode)
        {
            InitLsDateSlice();

            // Changes raised by this option's settings object reach SettingsPropertyChanged; Load
            // later takes settings from the option passed to it.
            optSeriesAnalysis.settings.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(SettingsPropertyChanged);

            sa_dialog = sa_dialog_;
        }

        public override string HelpLinkKeyword()
        {
            return "SA_HelpLink";
        }

        public bool Load(OptSeriesAnalysis optSeriesAnalysis)
        {
            // Everything below reads these settings. When a right axis was saved,
            // UpdateDoubleScale only sets the toggle, unlike the doubleScale setter, which would
            // reset nbSeriesRight to 1.
            settings = optSeriesAnalysis.settings;

            //Load double scale
            if (settings.nbSeriesRight != 0)
                UpdateDoubleScale(true);

            //dateMin fallback
            if (settings.dateMin == null)
            {
                // The net result leaves dateMin null; the two writes only pass the value through
                // the Settings property setter, whatever it does on assignment.
                settings.dateMin = settings.dateMax;
                settings.dateMin = null;
            }

            //dateBase100 fallback
            if (settings.dateBase100 == null)
            {
                // Same as for dateMin: dateBase100 ends up null after passing through its setter.
                settings.dateBase100 = settings.dateMax;
                settings.dateBase100 = null;
            }

            //Load Base100 Vars
            UpdateBase100Vars();

            //Enable Double Scale If Needed
            UpdateDoubleScaleEnabled();

            //Update Lines and Columns
            FillLsLines();
            // The forced periodSlice pass that follows recomputes the date range from dateStamp
            // and rebuilds the rows a second time, replacing the rows filled just above.
            FillLsColumns();

            //Force Updating MinMax
            SettingsPropertyChanged(null, new System.ComponentModel.PropertyChangedEventArgs("periodSlice"));

            //Force necessary vars updated by the SA FormulA
            if (settings.descendingOrder)
                settings.descendingOrder = settings.descendingOrder;

            return true;
        }

        /// <summary>
        /// Builds reportOptions from scratch out of the current settings and always returns true.
        /// </summary>
        public bool GetReportOptions(ref Dictionary<string, string> reportOptions, FormulaBar formulabar)
        {
            reportOptions.Clear();

            reportOptions.Add("currency", Identifier.FdsCurrencyId(_settings.currency));
            // sdate is empty when there is no start date, as with eIPO; both dates use yyyyMMdd.
            reportOptions.Add("sdate", _settings.dateMin == null ? "" : ((DateTime) _settings.dateMin).ToString("yyyyMMdd"));
            reportOptions.Add("edate", _settings.dateMax.ToString("yyyyMMdd"));

            reportOptions.Add("date", "0"); // stAsOfDate;
            
            // A one-unit Year, Month, Week or Quarter slice maps to YTD, MTD, WTD or QTD, a 7-day
            // Day slice also maps to WTD, and anything else stays D; for example, Day with nb 1
            // gives D and Month with nb 3 gives D.
            string strFrequency = "D";
            switch (_settings.dateSlice.type)
            {
                case DateSlice.Type.Year:
                    {
                        if (_settings.dateSlice.nb == 1)
                            strFrequency = "YTD";
                        break;
                    }
                case DateSlice.Type.Month:
                    {
                        if (_settings.dateSlice.nb == 1)
                            strFrequency = "MTD";
                        break;
                    }
                case DateSlice.Type.Week:
                    {
                        if (_settings.dateSlice.nb == 1)
                            strFrequency = "WTD";
                        break;
                    }
                case DateSlice.Type.Quarter:
                    {
                        if (_settings.dateSlice.nb == 1)
                            strFrequency = "QTD";
                        break;
                    }
                case DateSlice.Type.Day:
                    {
                        if (_settings.dateSlice.nb == 7)
                            strFrequency = "WTD";
                        break;
                    }
                default:
                    strFrequency = "D";
                    break;

            };

            reportOptions.Add("frq", strFrequency);

            return true;
        }

        public bool Save(ref ReportOpt reportOpt)
        {
            // Leaves the option untouched and returns false when it is not an OptSeriesAnalysis.
            if (!(reportOpt is OptSeriesAnalysis))
                return false;
            
            (reportOpt as OptSeriesAnalysis).settings = _settings;

            return true;
        }
        private void InitLsDateSlice()
        {
            // Offered frequencies in order: daily, weekly as seven days, monthly, quarterly and
            // yearly; no Week-typed entry is offered.
            ls_dateslice.Clear();
            ls_dateslice.Add(new DateSlice { type = DateSlice.Type.Day, nb = 1 });
            ls_dateslice.Add(new DateSlice { type = DateSlice.Type.Day, nb = 7 });
            ls_dateslice.Add(new DateSlice { type = DateSlice.Type.Month, nb = 1 });
            ls_dateslice.Add(new DateSlice { type = DateSlice.Type.Quarter, nb = 1 });
            ls_dateslice.Add(new DateSlice { type = DateSlice.Type.Year, nb = 1 });
        }

        /// <summary>
        /// Minimum number of column rows in the grid; FillLsColumns pads up to it.
        /// </summary>
        int ColumnsCountMin()
        {
            return 12;
        }

        //Update the identifier list depending of the options
        public bool FillLsColumns()
        {
            //Lines
            LsColumns.Clear();

            // Rebuilds the grid from the option's columns. With a right axis, the first (count -
            // nbSeriesRight) columns go left and the rest go right: 5 columns with nbSeriesRight 2
            // give 3 left and 2 right; with nbSeriesRight 0 every column gets eNone.
            int nbSeriesLeft = OptSeriesAnalysis().LsColumn.Count - settings.nbSeriesRight;
            int nbSeries = 0;
            foreach (SAColumn saColumn in OptSeriesAnalysis().LsColumn)
            {
                SAColumn.eYScale yscale = SAColumn.eYScale.eNone;
                if (settings.nbSeriesRight != 0)
                    yscale = ++nbSeries <= nbSeriesLeft ? SAColumn.eYScale.eLeft : SAColumn.eYScale.eRight;

                // New SAColumn objects are built, so yscale is always recomputed rather than taken
                // from the option.
                LsColumns.Add(new SAColumn { formula = saColumn.formula, identifier = saColumn.identifier, yscale = yscale });
            }

            // Negative when there are already 12 or more columns, in which case no padding is
            // added.
            int emptyLines = ColumnsCountMin() - LsColumns.Count;
            for (int i = 0; i < emptyLines; i++)
                LsColumns.Add(new SAColumn { formula = new Formula { type = Formula.eFormulatype.eUndefined, label = " " } });

            // -1 when the option has no columns.
            LsColumnsMaxIndex = OptSeriesAnalysis().LsColumn.Count - 1;

            return true;
        }

        private bool FillOptLsColumns(OptSeriesAnalysis optSeriesAnalysis)
        {
            // Writes the grid back to the option in grid order, dropping placeholder rows
            // (undefined formula) wherever they sit.
            optSeriesAnalysis.LsColumn.Clear();

            foreach (SAColumn c in LsColumns)
            {
                if (c.formula.type != Formula.eFormulatype.eUndefined)
                    optSeriesAnalysis.LsColumn.Add(c);
            }

            return true;
        }

        public bool RefreshLsColumns()
        {
            // Order matters: the grid is copied to the option first, so the double-scale check,
            // the left/right split and the Finish state below all count the edited columns;
            // rebuilding the grid then moves all placeholders to the end.
            FillOptLsColumns(OptSeriesAnalysis());
            UpdateDoubleScaleEnabled();
            FillLsColumns();
            UpdateMARFinishButtons();
            // Raised under a name that is not a property of this class, after every column
            // refresh.
            OnPropertyChanged("UpdateMainIdentifier");
            return true;
        }

       

        /// <summary>
        /// Minimum number of period rows; SetLsPeriod pads with blank labels to reach it.
        /// </summary>
        int LinesCountMin()
        {
            return 24;
        }

        public bool SetLsPeriod()
        {

            LsLines.Clear();

            // With no start date (as for IPO), only blank rows are shown.
            if (settings.periodSlice == PeriodSlice.eIPO || settings.dateMin == null)
            {
                for (int i = 0; i < LinesCountMin(); i++)
                    LsLines.Add(new PeriodString { label = "" });
                return true;
            }

            DateSlice dateSlice = settings.dateSlice;

            // Casts a nullable value; the check above has already returned when dateMin is not
            // set.
            DateTime dt = (DateTime)settings.dateMin;

            // Snaps the start to a period boundary before stepping. Weekly starts from EndOfWeek
            // of the working day before the date one week earlier, unless dt already ends a week;
            // other Day slices start from NextWorkingDay(dt); Month and Year start from the end of
            // the previous month or year, unless dt already ends one; Quarter starts from the end
            // of dt's own month.
            switch (dateSlice.type)
            {
                case DateSlice.Type.Day:
                    if (dateSlice.nb == 7)
                    {
                        if (!DateHelper.IsEndOfWeek(dt))
                            dt = DateHelper.EndOfWeek(DateHelper.PrevWorkingDay(dt.AddDays(-7)));
                    }
                    else
                    {
                        dt = DateHelper.NextWorkingDay(dt);
                    }
                    break;
                case DateSlice.Type.Month:
                    if (!DateHelper.IsEndOfMonth(dt))
                        dt = DateHelper.EndOfMonth(dt.AddMonths(-1));
                    break;
                case DateSlice.Type.Quarter:
                    dt = DateHelper.EndOfMonth(dt);
                    break;
                case DateSlice.Type.Year:
                    if (!DateHelper.IsEndOfYear(dt))
                        dt = DateHelper.EndOfYear(dt.AddYears(-1));
                    break;
            }

            // Labels use month-first order only when the lang setting is en-US, which is also its
            // default; any other value gives day-first. The same format is used for the dateMax
            // check below, so the two must stay identical.
            string frm = Repository.Instance.GetConfig("lang", "en-US") == "en-US" ? "MM/dd/yyyy" : "dd/MM/yyyy";


            List<PeriodString> datesList = new List<PeriodString>(200);
            // Steps until past dateMax. Only Day slices skip weekend dates, and each type advances
            // by its own rule below.
            for (DateTime date = dt; date <= settings.dateMax; )
            {
                if (dateSlice.type != DateSlice.Type.Day || !DateHelper.IsWeekEnd(date))
                    datesList.Add(new PeriodString { label = date.ToString(frm) });
                switch (dateSlice.type)
                {
                    case DateSlice.Type.Day:
                        if (dateSlice.nb == 7)
                        {
                            date = date.AddDays(7);
                        }
                        else if (dateSlice.nb == 1)
                        {
                            date = DateHelper.NextWorkingDay(date.AddDays(1));
                        }
                        else
                        {
                            date = DateHelper.NextWorkingDay(date.AddDays(1));
                        }
                        break;
                    case DateSlice.Type.Month:
                        // Month and Quarter re-snap to a month end after each step, so a row on
                        // the last day of a 30-day month is followed by the last day of the next
                        // month, not by the same day number.
                        date = DateHelper.EndOfMonth(date.AddMonths(1));
                        break;
                    case DateSlice.Type.Quarter:
                        date = DateHelper.EndOfMonth(date.AddMonths(3));
                        break;
                    case DateSlice.Type.Year:
                        // Year steps keep the day and month of the start date, which the snapping
                        // above normally places at a year end.
                        date = date.AddYears(1);
                        break;
                }
            }

            // Makes sure dateMax is always the last row, even when the stepping overshoots it
            // or the loop added no date.
            if (datesList.Count == 0 || datesList[datesList.Count - 1].label != settings.dateMax.ToString(frm))
                datesList.Add(new PeriodString { label = settings.dateMax.ToString(frm) });

            // Reversal happens after the dateMax row is appended, so in descending order dateMax
            // becomes the first row.
            if (settings.descendingOrder)
                datesList.Reverse();

            foreach (PeriodString d in datesList)
                LsLines.Add(d);

            //Check the table parameters
            int emptyLines = LinesCountMin() - LsLines.Count;
            // Blank rows are added only when fewer than 24 labels were produced.
            for (int i = 0; i < emptyLines; i++)
                LsLines.Add(new PeriodString { label = "" });

            return true;
        }

        public bool FillLsLines()
        {
            return SetLsPeriod();
        }

        public OptSeriesAnalysis OptSeriesAnalysis()
        {
            // Null when reportOpt is of another type.
            return reportOpt as OptSeriesAnalysis;
        }

        public override void OnUniniDlg()
        {
            // Writes the settings back to the option only when the base class marks the dialog as
            // valid.
            if (bIsValid)
            {
                Save(ref reportOpt);
            }
        }

        public OptSeriesAnalysis.Settings settings
        {
            get { return _settings; }
            set
            {
                _settings = value;
                OnPropertyChanged("settings");
            }
        }
        /// <summary>
        /// Bound to the warning popup; DisplayWarningMessage opens it and its timer closes it.
        /// </summary>
        public bool popupWarningOpen
        {
            get { return _popupWarningOpen; }

            set
            {
                _popupWarningOpen = value;
                OnPropertyChanged("popupWarningOpen");
            }
        }

        void DisplayWarningMessage()
        {
            // The warning applies only to chart outputs.
            if (settings.excelOutput == ExcelOutput.Report)
                return;

            // Counts the option's columns, so a column inserted into the grid but not yet copied
            // back by RefreshLsColumns is not counted.
            if (OptSeriesAnalysis().LsColumn.Count > 6)
            {
                popupWarningOpen = true; //Set it to true to launch the warning/info popup
                // The Elapsed handler hides the popup after 3000 ms and disposes the timer that
                // raised it; Elapsed is raised on a thread-pool thread.
                warningTimer = new System.Timers.Timer(3000);   
                warningTimer.Elapsed += (object o, System.Timers.ElapsedEventArgs e) =>
                {
                    popupWarningOpen = false; //Set it to false hide the warning/info popup
                    ((System.Timers.Timer)o).Dispose();
                };
                warningTimer.Enabled = true;
            }
        }
        #region FormulaBar

        bool IFormulaBarViewModel.IsTransposed()
        {
            return false;
        }

        string IFormulaBarViewModel.GetOptKeyword()
        {
            return reportOpt.keyword;
        }

        int IFormulaBarViewModel.GetOptLsColumnsCount()
        {
            // Counts only the real columns in the option, not the padded grid rows.
            return OptSeriesAnalysis().LsColumn.Count;
        }

        void IFormulaBarViewModel.InsertColumn(int index, Formula formula)
        {
            // Changes only the grid; the option's list is updated when RefreshLsColumns copies it
            // back. The new column takes the current Identifier property.
            LsColumns.Insert(index, new SAColumn { formula = formula, identifier = Identifier });
            DisplayWarningMessage();
        }

        void IFormulaBarViewModel.ModifyColumn(int index, Formula formula)
        {
            // Replaces the row with a new SAColumn holding only formula and identifier, so the old
            // row's yscale is not carried over.
            LsColumns[index] = new SAColumn { formula = formula, identifier = Identifier };
        }

        Formula IFormulaBarViewModel.GetFormula(object o)
        {
            // Null for anything that isn't an SAColumn.
            return (o as SAColumn)?.formula;
        }

        void IFormulaBarViewModel.RemoveColumnAt(int index)
        {
            // Keeps nbSeriesRight matched to the number of right-axis rows when one of them is
            // removed.
            if (LsColumns[index].yscale == SAColumn.eYScale.eRight)
                settings.nbSeriesRight--;

            LsColumns.RemoveAt(index);
        }

        void IFormulaBarViewModel.ClearLsColumns()
        {
            LsColumns.Clear();
        }

        void IFormulaBarViewModel.RefreshLsColumns()
        {
            RefreshLsColumns();
        }

        #endregion

        #region SettingsEvents
        void SettingsPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Derives dateMin and dateMax from the period slice, using dateStamp as the end date
            // for the preset ranges.
            if (e.PropertyName == "periodSlice")
            {
                DateTime dtStamp = settings.dateStamp;
                DateTime? dateMin = settings.dateMin;
                int i;

                switch (settings.periodSlice)
                {
                    case PeriodSlice.eMTD:
                        dateMin = new DateTime(dtStamp.Year, dtStamp.Month, 1);
                        break;
                    case PeriodSlice.eQTD:
                        // First month of the stamp's quarter: months 10-12 give 10, 7-9 give 7,
                        // 4-6 give 4 and the rest give 1, so a stamp in month 8 starts on day 1 of
                        // month 7.
                        i = dtStamp.Month >= 10 ? 10 : dtStamp.Month >= 7 ? 7 : dtStamp.Month >= 4 ? 4 : 1;
                        dateMin = new DateTime(dtStamp.Year, i, 1);
                        break;
                    case PeriodSlice.eYTD:
                        dateMin = new DateTime(dtStamp.Year, 1, 1);
                        break;
                    case PeriodSlice.e1Y:
                        dateMin = dtStamp.AddYears(-1);
                        break;
                    case PeriodSlice.e3Y:
                        dateMin = dtStamp.AddYears(-3);
                        break;
                    case PeriodSlice.e5Y:
                        dateMin = dtStamp.AddYears(-5);
                        break;
                    case PeriodSlice.e10Y:
                        dateMin = dtStamp.AddYears(-10);
                        break;
                    // No start date, so the rows become blank and sdate is sent empty.
                    case PeriodSlice.eIPO:
                        dateMin = null;
                        break;
                    // e20Y and eFT land here: the user's own dates are kept, swapped when dateMax
                    // precedes dateMin. A null dateMin compares false, so it stays null and
                    // dateMax is unchanged.
                    default:
                        if (settings.dateMax < settings.dateMin)
                        {
                            dtStamp = (DateTime)settings.dateMin;
                            dateMin = settings.dateMax;
                        }
                        else
                        {
                            dtStamp = settings.dateMax;
                            dateMin = settings.dateMin;
                        }
                        break;
                }

                disablePeriodSliceChange = true;
                settings.dateMax = dtStamp; //Update dateMax
                settings.dateMin = dateMin; //Update dateMin
                disablePeriodSliceChange = false;
                
                //Update Min and Max Vars For Base100
                if (isBase100AtMin)
                    settings.dateBase100 = settings.dateMin;
                else if (isBase100AtMax)
                    settings.dateBase100 = settings.dateMax;
                else
                    UpdateBase100Vars();

                // Rows are rebuilt only after both dates and the base-100 date are final.
                FillLsLines(); //Update line list periods
            }
            else if(e.PropertyName == "dateSlice" || e.PropertyName == "descendingOrder")
            {
                FillLsLines(); //Update line list periods
            }
            else if (e.PropertyName == "doubleScale")
            {
                // RefreshLsColumns clears and refills the grid, so the selection is saved here and
                // put back afterwards.
                int selectedIndex = sa_dialog.saColumns.SelectedIndex; //Saving selected column index

                //Update NbSeriesRight
                if (doubleScale)
                    settings.nbSeriesRight = 1;
                else
                    settings.nbSeriesRight = 0;

                // Turning double scale on always starts with one right-axis series, which
                // FillLsColumns gives to the last column; with 3 columns, the third goes right.
                RefreshLsColumns(); //Refreshing columns

                //Reset selectedindex
                sa_dialog.saColumns.SelectedIndex = selectedIndex;
            }
            else if (e.PropertyName == "nbSeriesRight")
            {
                // UpdateDoubleScale sets the toggle without the doubleScale setter, which would
                // run this handler again and reset nbSeriesRight to 0 or 1.
                UpdateDoubleScale(settings.nbSeriesRight > 0); //Updating the doubleScale UI Toggle Button
                RefreshLsColumns();
            }
            else if (e.PropertyName == "excelOutput")
            {
                // Report output turns off improvedTimeAxis and double scale; turning doubleScale
                // off runs the doubleScale branch, which sets nbSeriesRight to 0 and refreshes the
                // columns. Chart outputs turn off descending order instead.
                if (settings.excelOutput == ExcelOutput.Report)
                {
                    if (settings.improvedTimeAxis)
                        settings.improvedTimeAxis = false;
                    if (doubleScale) //Disable doubleScale if Non-Chart
                        doubleScale = false;
                }
                else if (settings.descendingOrder)                    
                    settings.descendingOrder = false;

                // Double scale is offered only for Line output with more than one real column.
                UpdateDoubleScaleEnabled(); //Update doublscale enabled if chart or not
            }
            else if (e.PropertyName == "indexedData")
            {
                // Keeps indexedData and base100 consistent: base100 can't stay on without
                // indexedData, and turning base100 on turns indexedData on.
                if (!settings.indexedData && settings.base100)
                    settings.base100 = false;                
            }
            else if (e.PropertyName == "base100")
            {
                if (settings.base100 && !settings.indexedData)
                    settings.indexedData = true;
            }
            else if (e.PropertyName == "fqlMode")
            {
                // The eEqualFDS mode turns off both indexedData and improvedTimeAxis.
                if (settings.fqlMode == eFQLMode.eEqualFDS)
                {
                    if (settings.indexedData)
                        settings.indexedData = false;

                    if (settings.improvedTimeAxis)
                        settings.improvedTimeAxis = false;
                }
            }
            else if (e.PropertyName == "chartMode")
            {
                // improvedTimeAxis is cleared for the eFDSChart mode.
                if (settings.chartMode == eChartMode.eFDSChart && settings.improvedTimeAxis)
                    settings.improvedTimeAxis = false;
            }
            return;
        }

        public void UpdateBase100Vars()
        {
            disableBase100Change = true;
            // Clamps dateBase100 into the range: below dateMin it moves up to dateMin, above
            // dateMax down to dateMax. A null base is left as is, and a null dateMin sets no lower
            // bound.
            if (settings.dateBase100 != null && settings.dateMin != null && settings.dateBase100 < settings.dateMin)
            {
                settings.dateBase100 = settings.dateMin;
            }
            else if (settings.dateBase100 != null && settings.dateBase100 > settings.dateMax)
            {
                settings.dateBase100 = settings.dateMax;
            }
            disableBase100Change = false;

            // At-min holds when the base and start are both null or the base equals dateMin;
            // at-max holds only when a base date equals dateMax. These flags decide whether a
            // later period change moves the base date with the range.
            isBase100AtMin = (settings.dateBase100 == null && settings.dateMin == null
                ? true : (settings.dateBase100 != null ? settings.dateBase100 == settings.dateMin : false));
            isBase100AtMax = (settings.dateBase100 != null ? settings.dateBase100 == settings.dateMax : false);
        }
        #endregion

        #region Behavior

        public int LsColumnsMaxIndex
        {
            get
            {
                return _lsColumnsMaxIndex;
            }
            set
            {
                _lsColumnsMaxIndex = value;
                OnPropertyChanged("lsColumnsMaxIndex");
            }
        }

        //Update doubleScaleToggleButton UI
        private void UpdateDoubleScale(bool doubleScale)
        {
            // Sets the toggle and notifies the UI without running SettingsPropertyChanged, so
            // nbSeriesRight is left as it is.
            _doubleScale = doubleScale;
            OnPropertyChanged("doubleScale");
        }

        //Active doubleScale if there is 2 data items at least for a Line chart
        private void UpdateDoubleScaleEnabled()
        {
            doubleScaleEnabled = (settings.excelOutput == ExcelOutput.Line && OptSeriesAnalysis().LsColumn.Count > 1);
        }
        #endregion

        #region Databinding


        public ObservableCollection<SAColumn> LsColumns
        {
            get { return ls_columns; }
        }

        public ObservableCollection<PeriodString> LsLines
        {
            get { return ls_lines; }
        }

        public ObservableCollection<DateSlice> LsDateSlice
        {
            get { return ls_dateslice; }
        }

        public Identifier Identifier
        {
            get { return _identifier; }

            set
            {
                _identifier = value;
                OnPropertyChanged("Identifier");
            }
        }

        public bool doubleScale
        {
            get
            {
                return _doubleScale;
            }
            set
            {
                _doubleScale = value;
                OnPropertyChanged("doubleScale");
                // Runs the settings handler directly, because doubleScale lives on this view model
                // and not on Settings; this updates nbSeriesRight and rebuilds the columns.
                SettingsPropertyChanged(null, new System.ComponentModel.PropertyChangedEventArgs("doubleScale"));
            }
        }

        public bool doubleScaleEnabled
        {
            get
            {
                return _doubleScaleEnabled;
            }
            set
            {
                _doubleScaleEnabled = value;
                OnPropertyChanged("doubleScaleEnabled");
            }
        }


        public bool FinishIsEnabled
        {
            get { return _finishIsEnabled; }
            set { _finishIsEnabled = value; OnPropertyChanged("FinishIsEnabled"); }
        }
        public string FinishToolTip
        {
            get { return _finishToolTip; }
            set { _finishToolTip = value; OnPropertyChanged("FinishToolTip"); }
        }

        void UpdateMARFinishButtons()
        {
            // Finish is enabled only with at least one real column; the tooltip is null while it
            // is enabled.
            FinishIsEnabled = OptSeriesAnalysis().LsColumn.Count != 0;
            FinishToolTip = OptSeriesAnalysis().LsColumn.Count != 0 ? null : "Add a Data Item to be able to generate a report";

        }
        #endregion

        public void AddItem(Identifier id, Formula formula, SA_dialog sa_dialog)
        {
            // Invalid identifiers are ignored.
            if (!Identifier.IsValid(id))
                return;
            
            // Inserts just below the selected row; with SelectedIndex -1 the item goes to index 0.
            int insertAfter = sa_dialog.saColumns.SelectedIndex + 1;
            LsColumns.Insert(insertAfter, new SAColumn { formula = formula, identifier = id});
            RefreshLsColumns(); //Update list - hide empty lines
            // The refresh above rebuilds the grid, so the selection is set again afterwards.
            sa_dialog.saColumns.SelectedIndex = insertAfter;
            DisplayWarningMessage();
        }

        public void AddReference(Identifier idRef, Formula formula, SA_dialog sa_dialog)
        {
            if (!Identifier.IsValid(idRef))
                return;

            // Constituents of the reference identifier are fetched with the option's
            // usefuelservice flag and a fixed date; idRef is passed by ref, so Fetch may replace
            // it.
            RemoteFctParams remoteFctParams = new RemoteFctParams(OptSeriesAnalysis().usefuelservice);
            var ls_idsToAdd = Constituents.Fetch(
                ref idRef,
                new DateTime(2500, 12, 31),
                false,
                remoteFctParams);

            // When there are no constituents, nothing is added.
            if (ls_idsToAdd == null || ls_idsToAdd.Count == 0)
                return;

            AddList(ls_idsToAdd, formula, sa_dialog);
        }
        
        internal void AddList(List<Identifier> ls_idsToAdd, Formula formula, SA_dialog sa_dialog)
        {
            if (ls_idsToAdd == null || ls_idsToAdd.Count == 0)
                return;
            
            // Identifiers are inserted in list order starting below the selection, and the first
            // of them is selected after the refresh.
            int choice = sa_dialog.saColumns.SelectedIndex + 1;
            int insertAfter = choice;

            foreach (Identifier id in ls_idsToAdd)
                LsColumns.Insert(insertAfter++, new SAColumn { formula = formula, identifier = id });

            RefreshLsColumns(); //Update ComboBox - hide empty lines
            sa_dialog.saColumns.SelectedIndex = choice;
            DisplayWarningMessage();
        }

        internal void MoveColumn(SAColumn column)
        {
            // Moves a column across the left/right boundary. count - nbSeriesRight is the index of
            // the first right column; a left column is removed from before that point, so the
            // index drops by one and the column becomes the first right column. Example: with 5
            // columns and nbSeriesRight 2, moving column 0 inserts at 2 and nbSeriesRight becomes
            // 3; moving column 3 inserts at 3, making it the last left column with nbSeriesRight
            // 1.
            int newIndex = OptSeriesAnalysis().LsColumn.Count - settings.nbSeriesRight;

            //Check Y scale is left and remove 1 to the nbSeriesLeft
            if (column.yscale != SAColumn.eYScale.eRight)
                newIndex--;

            LsColumns.Remove(column); //Remove old item
            LsColumns.Insert(newIndex, column); //Adding it to the new index

            // eNone counts as left here. Only the grid and nbSeriesRight change; this method does
            // not write the option's list.
            settings.nbSeriesRight += column.yscale == SAColumn.eYScale.eRight ? -1 : 1; //Update nbSeriesRight
        }
    }
}

/*
 * Backs a company report options dialog. Load copies an OptCompanyReport's settings, formula
 * columns and identifiers into observable lists for binding. Reassigning settings properties to
 * themselves raises change events, and four handlers turn those events into slice captions, a
 * checked period range and rebuilt row labels. The slice handler stays off until Load has
 * finished. Row labels get end dates from a remote query, kept in a static cache per identifier.
 * Save writes the defined columns, the estimate counts and the settings object back to the report.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Threading;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using BelreVo.QRLib.UI.Controls;
using BelreVo.QRLib.Report;
using static BelreVo.TaskPane.Widgets.Output;

using BelreVo.TaskPane.Widgets;
using Formula = BelreVo.QRLib.Data.Formula;
using Identifier = BelreVo.QRLib.Data.Identifier;


namespace QuickReportUI
{
   /// <summary>
   /// Implements the formula bar's view-model interface, so the formula bar inserts, edits and
   /// removes entries of LsColumns directly; those edits reach the report's LsColumn only through
   /// FillOptLsColumns (Save or RefreshLsColumns).
   /// </summary>
   class CR_ViewModel : DlgOption_ViewModel, BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel
   {
      /// <summary>
      /// All four handlers go on the same PropertyChanged event and each filters on PropertyName,
      /// so every settings notification reaches all four, in this order.
      /// </summary>
      public CR_ViewModel(OptCompanyReport optCompanyReport, InvokeMode invokeMode) : base(optCompanyReport, invokeMode)
      {
         optCompanyReport.settings.PropertyChanged += new PropertyChangedEventHandler(PeriodTypePropertyChanged);
         optCompanyReport.settings.PropertyChanged += new PropertyChangedEventHandler(PeriodSlicePropertyChanged);
         optCompanyReport.settings.PropertyChanged += new PropertyChangedEventHandler(TimeAxisPropertyChanged);
         optCompanyReport.settings.PropertyChanged += new PropertyChangedEventHandler(ShowFutureYearsPropertyChanged);
      }

      public override string HelpLinkKeyword() { return "CR_HelpLink"; }

      /// <summary>
      /// Replaced as a whole by Load and handed to the report by Save, so view model and report
      /// then share one Settings instance.
      /// </summary>
      private OptCompanyReport.Settings _settings = new OptCompanyReport.Settings();
      public OptCompanyReport.Settings settings {
         get { return _settings; }
         set { _settings = value; OnPropertyChanged("settings"); }
      }

      /// <summary>
      /// Order matters: settings must be assigned before SetLsPeriod and FillLsColumns, because
      /// both read it (the period range, transposed for the minimum counts). SetLsPeriod also reads
      /// LsIdentifier[0], so the report needs at least one identifier.
      /// </summary>
      public bool Load(OptCompanyReport optCompanyReport)
      {
         settings = optCompanyReport.settings;
         SetLsPeriod();
         FillLsColumns();

         foreach (Identifier id in optCompanyReport.LsIdentifier)
            LsIdentifiers.Add(id);

         // Raises a periodType notification so PeriodTypePropertyChanged fills the slice captions;
         // its periodSlice reassignment is ignored here because bPeriodSliceEventEnabled is still
         // false, which keeps the loaded range unchanged.
         settings.periodType = settings.periodType;
         if (false == settings.transposed)
            settings.transposed = settings.transposed; // create EmptyColumn
         if (false == settings.ascendingTimeAxis)
            settings.ascendingTimeAxis = settings.ascendingTimeAxis; // reset time axis consistency
         // From now on a slice change recomputes periodFrom and periodTo.
         bPeriodSliceEventEnabled = true;
         return true;
      }

      /// <summary>
      /// Rebuilds the dictionary from scratch. date, sdate and edate are always "0", year is
      /// periodTo in the form AsFDS(false) produces, and currency comes from
      /// Identifier.FdsCurrencyId.
      /// </summary>
      public bool GetReportOptions(ref Dictionary<string, string> reportOptions, BelreVo.QRLib.UI.Controls.FormulaBar formulabar)
      {
         reportOptions.Clear();
         reportOptions.Add("currency", Identifier.FdsCurrencyId(_settings.currency));
         reportOptions.Add("date", "0");
         reportOptions.Add("sdate", "0");
         reportOptions.Add("edate", "0");

         string st_periodTo = "";
         string st_year = "";

         st_periodTo = new Period(_settings.periodTo).AsFDS(false);

         List<BelreVo.TaskPane.Widgets.Output.Formula> formulas = formulabar.CurrentWidgetFormulas();
         BelreVo.QRLib.UI.FormulaSelectionState.Metadata.Formula ffm = null;
         BelreVo.TaskPane.Widgets.Output.Formula formula = null;
         // Scans formulas in order and stops after the first one that leaves st_year non-empty.
         // Within one formula the last matching "$rbase$" argument wins.
         for (int iFor = 0; iFor < formulas.Count; iFor++)
         {
            formula = formulas[iFor];
            ffm = formulabar.FormulaSelectionState().GetFormulaMetadata(formula);
            for (int iArg = 0; iArg < ffm.ls_arg.Count; iArg++)
            {
               BelreVo.QRLib.UI.FormulaSelectionState.Metadata.Arg arg = ffm.ls_arg[iArg];
               if (arg.keyword != "$rbase$")
                  continue;
               // Skips arguments whose FQL index lies past the formula's FqlCodes or that carry no
               // value map.
               if (arg.fqlIdx >= formula.FqlCodes.Count || arg.values == null)
                  continue;
               // The map is keyed by the integer value of the current periodType written as a
               // string.
               st_year = arg.values[((int)_settings.periodType).ToString()];
            }
            if (false == String.IsNullOrEmpty(st_year))
               break;
         }

         reportOptions.Add("year", st_periodTo);
         reportOptions.Add("rbase", st_year);

         return true;
      }

      /// <summary>
      /// Returns false and changes nothing when reportOpt is not an OptCompanyReport.
      /// </summary>
      public bool Save(ref ReportOpt reportOpt)
      {
         if (reportOpt is OptCompanyReport == false)
            return false;
         OptCompanyReport rpt = (reportOpt as OptCompanyReport);

         // Placeholder columns are dropped here, so only defined formulas are stored.
         FillOptLsColumns(rpt);

         Period periodTo = new Period(_settings.periodTo);
         Period periodPub = _settings.PeriodPub(_settings.periodType);
         // All three estimate counts get the same value: the Period difference between periodTo
         // and the published period of the current type, whatever that type is.
         _settings.NbEstimateY = _settings.NbEstimateH = _settings.NbEstimateQ = periodTo - periodPub;

         // Stores this view model's Settings object itself, not a copy.
         rpt.settings = this._settings;
         return true;
      }

      public OptCompanyReport OptCompanyReport()
      {
         return reportOpt as OptCompanyReport;
      }

      #region Columns

      /// <summary>
      /// Minimum number of visible columns: 12 when transposed, 21 otherwise.
      /// </summary>
      private int ColumnsCountMin()
      {
         return settings.transposed ? 12 : 21;
      }

      /// <summary>
      /// Copies the report's columns, then pads with placeholders. Example: not transposed with 5
      /// formulas gives 16 placeholders (type eUndefined, label " ") and LsColumnsMaxIndex 4. With
      /// no formulas the index is -1, and with 21 or more formulas nothing is added.
      /// </summary>
      public bool FillLsColumns()
      {
         LsColumns.Clear();

         // fill LsColumns with opt's LsColumn
         foreach (Formula formula in OptCompanyReport().LsColumn)
            LsColumns.Add(formula);

         // Complete column list with empty column until min number is reached
         int nbEmptycolumnToAdd = ColumnsCountMin() - LsColumns.Count;
         for (int n = 0; n < nbEmptycolumnToAdd; n++)
         {
            Formula formula = new Formula();
            formula.type = Formula.eFormulatype.eUndefined;
            formula.label = " ";
            LsColumns.Add(formula);
         }
         
         LsColumnsMaxIndex = OptCompanyReport().LsColumn.Count - 1;
         return true;
      }

      /// <summary>
      /// Writes back only entries whose type is not eUndefined, so the padding added by
      /// FillLsColumns never reaches the report.
      /// </summary>
      bool FillOptLsColumns(OptCompanyReport optCompanyReport)
      {
         optCompanyReport.LsColumn.Clear();
         foreach ( Formula column in LsColumns)
            if (column.type != Formula.eFormulatype.eUndefined)
               optCompanyReport.LsColumn.Add(column);

         return true;
      }

      /// <summary>
      /// Round trip: push the edited columns to the report, then rebuild the padded list from it.
      /// This renormalizes the padding after an insert or removal.
      /// </summary>
      public bool RefreshLsColumns()
      {
         FillOptLsColumns(OptCompanyReport());
         return FillLsColumns();
      }

      #endregion

      #region Lines

      /// <summary>
      /// Minimum number of row lines: 21 when transposed, 24 otherwise.
      /// </summary>
      private int LinesCountMin()
      {
         return settings.transposed ? 21 : 24;
      }

      /// <summary>
      /// Builds one entry per period from the first to the last, stepping by +1 or -1 according to
      /// the time axis. Example: ascending from 2019 to 2021 gives 2019, 2020, 2021, and descending
      /// gives the reverse.
      /// </summary>
      public bool SetLsPeriod()
      {
         LsLines.Clear();

         Period dtFirst = new Period(settings.ascendingTimeAxis ? settings.periodFrom : settings.periodTo);
         Period dtLast = new Period(settings.ascendingTimeAxis ? settings.periodTo : settings.periodFrom);
         int d = settings.ascendingTimeAxis ? +1 : -1;

         List<EndDatePeriods.TString> ls = new List<EndDatePeriods.TString>();
         // The loop ends only when the stepped period equals dtLast, so it relies on From and To
         // having the same period type and on From not being after To. The Settings setters and
         // TimeAxisPropertyChanged keep these true.
         while (true)
         {
            ls.Add(new EndDatePeriods.TString { period = dtFirst.AsString(), label = dtFirst.AsYYYPP() });
            if (dtFirst == dtLast)
               break;
            dtFirst += d;
         }

         // Get end dates
         // empty if error
         RemoteFctParams remotefctparams = new RemoteFctParams(OptCompanyReport().usefuelservice);
         // Uses only the first identifier. When Fetch fails, enddate stays null and the label ends
         // with a trailing space, since concatenating null adds nothing.
         EndDatePeriods.Fetch(OptCompanyReport().LsIdentifier[0], ref ls, remotefctparams);

         foreach (EndDatePeriods.TString s in ls)
            LsLines.Add(new PeriodString { label = s.label + " " + s.enddate });

         // Complete line list with empty lines until min number is reached
         int nbEmpty = LinesCountMin() - LsLines.Count;
         for (int n = 0; n < nbEmpty; n++)
            LsLines.Add(new PeriodString { label = "" });

         return true;
      }

      public bool FillLsLines()
      {
         return SetLsPeriod();
      }

      /// <summary>
      /// Fills end dates for a list of periods, using a static cache shared by all instances that
      /// holds results for one identifier at a time.
      /// </summary>
      class EndDatePeriods
      {
         public class TString
         {
            public string period;
            public string label;
            public string enddate;
         }

         class Request
         {
            public Identifier id;
            public string periodFrom;
            public string periodTo;
         }

         #region cache
         /// <summary>
         /// The identifier the cache currently belongs to; the cache is cleared when a different
         /// one is requested.
         /// </summary>
         static Identifier id = new Identifier();
         static List<TString> lsCache = new List<TString>();
         #endregion

         /// <summary>
         /// Sets enddate on each entry of ls in place. Returns false, leaving end dates unset, on
         /// an empty list, a missing response or value, or a result count that differs from the
         /// request.
         /// </summary>
         static public bool Fetch(Identifier id_, ref List<TString> ls, RemoteFctParams remotefctparams)
         {
            // Compared with Identifier's != operator; a switch of identifier discards every cached
            // end date.
            if (id != id_)
            {
               id = id_;
               lsCache.Clear();
            }

            if (ls.Count == 0)
               return false;

            // The range is taken from the list ends, so with a descending axis sFrom is the later
            // period.
            string sFrom = ls[0].period;
            string sTo = ls[ls.Count - 1].period;

            {
               // The cache is trusted only when every period of the range is present.
               if (ls.TrueForAll(delegate(TString tsL) { return null != lsCache.Find(delegate(TString tsF) { return tsF.period == tsL.period; }); }))
               {
                  foreach (TString ts in ls)
                     ts.enddate = lsCache.Find(delegate(TString tsF) { return tsF.period == ts.period; }).enddate;
                  return true;
               }
            }
            // A cache miss on any single period causes one remote request covering the whole
            // range.
            var query = new Query();
            query.Add(new BelreVo.QRLib.Service.Action { action = "qr_query", parameters = new Parameters(new Request
            {
               id = id,
               periodFrom = sFrom,
               periodTo = sTo,
            }, "GETENDDATEPERIODS") });

            var resultRemote = RemoteFctCommandFactory.RemoteFctService(remotefctparams.serviceType).Execute(query);
            if (resultRemote.parsedJson == null)
               return false;

            Newtonsoft.Json.Linq.JToken tok_value = resultRemote.parsedJson.SelectToken("result[0].value", false);
            if (tok_value == null)
               return false;
            List<string> lsResult = Newtonsoft.Json.JsonConvert.DeserializeObject<List<string>>(tok_value.ToString());
            // The result is matched to ls by position, so any count mismatch rejects the whole
            // answer.
            if (lsResult.Count != ls.Count)
               return false;
            int n = 0;
            // Periods already cached keep their old end date; only new periods are added.
            foreach (TString ts in ls)
            {
               ts.enddate = lsResult[n++];
               if (null == lsCache.Find(delegate(TString tsF) { return tsF.period == ts.period; }))
                  lsCache.Add(new TString { period = ts.period, enddate = ts.enddate });
            }
            return true;
         }
      }

      #endregion

      #region commands

      /// <summary>
      /// Both the multiple-area and end buttons are refused while the report's own LsColumn is
      /// empty. That list changes only through FillOptLsColumns, so formulas not yet pushed to the
      /// report do not count.
      /// </summary>
      public override void OnWizardButton(object sender, string stClickedId_)
      {
         if (stClickedId_ == "IDM_MULTIPLEAREA")
         {
            if (this.OptCompanyReport().LsColumn.Count == 0)
            {
               System.Windows.Forms.MessageBox.Show("Your formula selection is empty: unable to generate the table");
               return;
            }
         }
         else if (stClickedId_ == "IDM_END")
         {
            if (this.OptCompanyReport().LsColumn.Count == 0)
            {
               System.Windows.Forms.MessageBox.Show("Your formula selection is empty: unable to generate the table");
               return;
            }
         }

         base.OnWizardButton(sender, stClickedId_);
      }

      /// <summary>
      /// Saves only when the base dialog reports itself valid.
      /// </summary>
      public override void OnUniniDlg()
      {
         if (base.bIsValid == true)
            Save(ref reportOpt);
      }
      #endregion


      #region FormulaBarViewModel
      /// <summary>
      /// Reports true exactly when settings.transposed is false.
      /// </summary>
      bool BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.IsTransposed()
      {
         return false == settings.transposed;
      }

      string BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.GetOptKeyword()
      {
         return reportOpt.keyword;
      }

      int BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.GetOptLsColumnsCount()
      {
         return OptCompanyReport().LsColumn.Count;
      }

      void BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.InsertColumn(int index, Formula formula)
      {
         LsColumns.Insert(index, formula);
      }

      /// <summary>
      /// Keeps a user-set label: if the entry being replaced had a custom label, the new formula
      /// takes it over.
      /// </summary>
      void BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.ModifyColumn(int index, Formula formula)
      {
         if (LsColumns[index].IsCustomLabel)
            formula.label = LsColumns[index].label;
         LsColumns[index] = formula;
      }

      Formula BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.GetFormula(Object o)
      {
         return o as Formula;
      }

      void BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.RemoveColumnAt(int index)
      {
         LsColumns.RemoveAt(index);
      }

      void BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.ClearLsColumns()
      {
         LsColumns.Clear();
      }

      void BelreVo.QRLib.UI.Controls.FormulaBar.IFormulaBarViewModel.RefreshLsColumns()
      {
         RefreshLsColumns();
      }
      #endregion

      #region Properties


      /// <summary>
      /// Captions for the three slice choices; PeriodTypePropertyChanged sets them according to the
      /// period type.
      /// </summary>
      private string _label5Years;
      public string label5Years
      {
         get { return _label5Years; }
         private set { _label5Years = value; OnPropertyChanged("label5Years"); }
      }

      private string _label10Years;
      public string label10Years
      {
         get { return _label10Years; }
         private set { _label10Years = value; OnPropertyChanged("label10Years"); }
      }

      private string _label20Years;
      public string label20Years
      {
         get { return _label20Years; }
         private set { _label20Years = value; OnPropertyChanged("label20Years"); }
      }

       //period type changed
      void PeriodTypePropertyChanged(object sender, PropertyChangedEventArgs e)
      {
         if (e.PropertyName != "periodType")
            return;

         // Yearly slices read 5Y/10Y/20Y, semesters 3Y/5Y/10Y, and any other type 1Y/2Y/5Y.
         if (settings.periodType == BelreVo.QRLib.Data.PeriodType.eYear)
         {
            label5Years = "5Y";
            label10Years = "10Y";
            label20Years = "20Y";
         }
         else if (settings.periodType == BelreVo.QRLib.Data.PeriodType.eSemester)
         {
            label5Years = "3Y";
            label10Years = "5Y";
            label20Years = "10Y";
         }
         else
         {
            label5Years = "1Y";
            label10Years = "2Y";
            label20Years = "5Y";
         }

         // do not need to validate end is correct as periodSlice call it internally
         settings.periodSlice = settings.periodSlice;
      }

      //period slice changed triggered by periodSlice Combobox box selection
      int NbPeriods(BelreVo.QRLib.Data.PeriodType periodType, BelreVo.QRLib.Data.PeriodSlice periodslice)
      {
         // Number of periods to go back from the published period to reach periodFrom. Example:
         // yearly with e10Y gives 9, so From through the published year spans 10 years. An unknown
         // slice falls back to the type's e5Y value, and an unknown type gives 0.
         switch (periodType)
         {
            case PeriodType.eYear:
               switch (periodslice)
               {
                  case PeriodSlice.e5Y: return 4;
                  case PeriodSlice.e10Y: return 9;
                  case PeriodSlice.e20Y: return 19;
                  default: return 4;
               }
            case PeriodType.eSemester:
               switch (periodslice)
               {
                  case PeriodSlice.e5Y: return 5;
                  case PeriodSlice.e10Y: return 9;
                  case PeriodSlice.e20Y: return 19;
                  default: return 5;
               }
            case PeriodType.eQuarter:
               switch (periodslice)
               {
                  case PeriodSlice.e5Y: return 3;
                  case PeriodSlice.e10Y: return 7;
                  case PeriodSlice.e20Y: return 19;
                  default: return 3;
               }
         }
         return 0;
      }

      /// <summary>
      /// False until Load finishes, so slice notifications raised while loading do not change the
      /// range.
      /// </summary>
      private bool bPeriodSliceEventEnabled;
      void PeriodSlicePropertyChanged(object sender, PropertyChangedEventArgs e)
      {
         if (!bPeriodSliceEventEnabled)
            return;

         if (e.PropertyName != "periodSlice")
            return;

         // eFT only snaps the current From to the start and To to the end of the period type,
         // without moving the range.
         if (settings.periodSlice == PeriodSlice.eFT)
         {
            Period periodFrom = new Period(settings.periodFrom);
            periodFrom.SetBeginOf(settings.periodType);
            settings.periodFrom = periodFrom.ToString();
            Period periodTo = new Period(settings.periodTo);
            periodTo.SetEndOf(settings.periodType);
            settings.periodTo = periodTo.ToString();
            return;
         }

         Period toPeriod = new Period(settings.periodTo);
         // To is raised to at least the estimate period; otherwise it is reassigned so the setter
         // clamps it again.
         if (toPeriod < settings.PeriodEst()) // "To" is lesser than "Est"
         {
            toPeriod = settings.PeriodEst();
            settings.periodTo = toPeriod.AsString();
         }
         else
            settings.periodTo = settings.periodTo; // validate "To"

         // From is set relative to the published period, not to To. Example: yearly e5Y gives
         // published minus 4, and the periodFrom setter then caps it at To.
         toPeriod = settings.PeriodPub(settings.periodType) - NbPeriods(settings.periodType, settings.periodSlice);
         settings.periodFrom = toPeriod.ToString();
      }

      // Update Period lines following time axis modification
      void TimeAxisPropertyChanged(object sender, PropertyChangedEventArgs e)
      {
         // A direction change reverses the row order, so the lines are rebuilt.
         if (e.PropertyName == "ascendingTimeAxis")
         {
            SetLsPeriod();
            return;
         }

         if (e.PropertyName == "periodFrom" || e.PropertyName == "periodTo")
         {
            Period from = new Period(settings.periodFrom);
            Period to = new Period(settings.periodTo);
            // Rebuilds only when both ends share a period type, because SetLsPeriod steps from one
            // to the other until they are equal.
            if (from.HasSamePeriodType(to))
               SetLsPeriod();
         }
      }

      //Update ETo when showFutureYears button change
      void ShowFutureYearsPropertyChanged(object sender, PropertyChangedEventArgs e)
      {
         if (e.PropertyName != "showFutureYears")
            return;

         // When unchecked, To returns to the published period. When checked, the estimate count
         // for the current type is reset to a fixed 3 (year), 4 (semester) or 8 (other) and added.
         Period futureYearsMarker = settings.PeriodPub(settings.periodType);
         if (settings.showFutureYears)
         {
            int nbEstimate = 0;
            if (settings.periodType == BelreVo.QRLib.Data.PeriodType.eYear)
            {
               nbEstimate = settings.NbEstimateY = 3;
            }
            else if (settings.periodType == BelreVo.QRLib.Data.PeriodType.eSemester)
            {
               nbEstimate = settings.NbEstimateH = 4;
            }
            else
            {
               nbEstimate = settings.NbEstimateQ = 8;
            }
            futureYearsMarker += nbEstimate;
         }

         // The periodTo setter clamps the value and sets showFutureYears only if it disagrees, so
         // this does not trigger this handler again.
         settings.periodTo = futureYearsMarker.ToString();
      }

      private int _lsColumnsMaxIndex;
      public int LsColumnsMaxIndex
      {
         get { return _lsColumnsMaxIndex; }
         // Raises the notification under "lsColumnsMaxIndex", with a lower-case first letter.
         set { _lsColumnsMaxIndex = value; OnPropertyChanged("lsColumnsMaxIndex"); }
      }

      /// <summary>
      /// Columns bound to the dialog, including placeholder entries; the report's LsColumn holds
      /// only defined formulas.
      /// </summary>
      private ObservableCollection<Formula> ls_columns = new ObservableCollection<Formula>();
      public ObservableCollection<Formula> LsColumns { get { return ls_columns; } }

      /// <summary>
      /// Row labels as "label enddate", padded with blank entries.
      /// </summary>
      private ObservableCollection<PeriodString> ls_lines = new ObservableCollection<PeriodString>();
      public ObservableCollection<PeriodString> LsLines { get { return ls_lines; } }

      /// <summary>
      /// Filled by Load from the report; the settable property lets a caller replace the whole
      /// collection.
      /// </summary>
      private ObservableCollection<Identifier> ls_identifiers = new ObservableCollection<Identifier>();
      public ObservableCollection<Identifier> LsIdentifiers { get { return ls_identifiers; } set { ls_identifiers = value; } }
      #endregion private properties
   }
}

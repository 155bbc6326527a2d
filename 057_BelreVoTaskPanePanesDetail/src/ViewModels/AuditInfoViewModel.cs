/*
 * Builds the view model behind an audit detail pane from an AuditInfo and a parsed input formula.
 * The constructor stores both and sorts the operator list longest-first, because the tree nodes
 * built next use that list to split operators off their labels. Initialize walks the flat,
 * level-numbered list of parts and rebuilds two trees from it: the audit breakdown, and a
 * related-formulas tree that holds only the parts with an FQL formula. FindParentNode keeps a
 * separate depth counter for each tree. CheckForStaleData compares the cell's displayed text with
 * the audit value through a fixed sequence of numeric, format, percentage, NA and date tests.
 * Commands open the company report link and queue a volatile code check on the dispatcher.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class AuditInfoViewModel : ViewModelBase
    {
        /// <summary>
        /// Static, so the expand-all choice is shared by every instance and every audit tree node,
        /// which read and write it through AuditExpandCollapseAll. The default is true.
        /// </summary>
        private static readonly BoolSetting AuditTreeExpandAll = new BoolSetting("DetailAuditExpandAll", true);
        private List<string> _sortedOperatorList;
        private string _htmlReportName;
        private Dictionary<string, object> _htmlReportState;

        public AuditInfoViewModel(AuditInfo info, BaseFormulaParser formula)
        {
            Info = info;
            // Must run before Initialize, because each node constructor parses operators from this
            // list. InputFormula is also assigned first, because Initialize reads it.
            SortedOperatorList = Info.Operators;
            InputFormula = formula;
            Initialize();
        }

        public AuditControlLowerTreeViewViewModel LowerTreeView { get; private set; }
        public TreeViewViewModelBase AuditBreakdown { get; private set; }
        public TreeViewViewModelBase RelatedFormulas { get; private set; }
        public string CompanyName { get { return Info.CompanyName; } }
        public string CompanyReportSyvarelUrl { get { return Info.CompanyReport; } }
        public bool ShowCompanyNameAsLink
        {
            // With both name and URL the name shows as a link, with only a name it shows as text,
            // and with no name neither shows.
            get { return !string.IsNullOrEmpty(CompanyName) && !string.IsNullOrEmpty(CompanyReportSyvarelUrl); }
        }
        public bool ShowCompanyNameAsText
        {
            get { return !string.IsNullOrEmpty(CompanyName) && string.IsNullOrEmpty(CompanyReportSyvarelUrl); }
        }
        public string ReportDate { get { return Info.Date; } }
        public string Formula { get { return Info.Formula; } }
        public string Value { get { return Info.Value; } }
        public string Source { get { return Info.Source; } }
        public string Symbol { get { return Info.Symbol; } }

        private ReferencesUsedViewModel _referencesUsed;
        public ReferencesUsedViewModel ReferencesUsed
        {
            get { return _referencesUsed; }
            set { _referencesUsed = value; OnPropertyChanged("ReferencesUsed"); }
        }

        public string HtmlReportName
        {
            get { return _htmlReportName; }
            set
            {
                // The equality guard raises PropertyChanged only when the name actually changes.
                if (value == _htmlReportName) return;
                _htmlReportName = value;
                OnPropertyChanged("HtmlReportName");
            }
        }

        public Dictionary<string, object> HtmlReportState
        {
            get { return _htmlReportState; }
            set
            {
                // This is a reference comparison, so assigning the same dictionary instance again
                // raises no notification.
                if (_htmlReportState == value) return;
                _htmlReportState = value;
                OnPropertyChanged("HtmlReportState");
            }
        }

        public bool ShowDetailHtmlReport { get { return Info.HasHtmlReport; } }
        public bool ShowDataItem { get { return Info.HasDataItemSection; } }
        public bool HasMixedCurrencies { get { return Info.HasMixedCurrencies; } }
        public bool HasNowDerivedInputs { get; private set; }
        /// <summary>
        /// No stale warning is given when the formula has now-derived inputs. In that case every
        /// audit node shows "#VALUE!" instead of its value.
        /// </summary>
        public bool HasStaleData { get { return CheckForStaleData() && !HasNowDerivedInputs; } }
        public string NaReasonWarningMessage { get { return Info.NaReasonWarningMessage; } }

        public string WarningText
        {
            get
            {
                // PowerPoint is checked first, so it takes priority over the Cydadex context.
                if (Globals.OfficeAppInfo.Name == "Microsoft PowerPoint")
                {
                    return Properties.Resources.PPTWarningRefreshCell;
                }
                if (InputFormula.FormulaContext == BaseFormulaParser.Context.Cydadex)
                {
                    return Properties.Resources.WarningRefreshCydadexCell;
                }

                return Properties.Resources.WarningRefreshCell;
            }
        }

        public static bool AuditExpandCollapseAll
        {
            get { return AuditTreeExpandAll.Value; }
            set { AuditTreeExpandAll.Value = value; }
        }

        public List<string> SortedOperatorList
        {
            get { return _sortedOperatorList; }
            private set
            {
                // A null list stays null, and ParseAuditLabelForOperator then finds no operator.
                // Ordering by descending length makes the longest operator match first. For
                // example, with "<" and "<=", the label "<= 5" yields "<=".
                _sortedOperatorList = value == null ? null :
                    value.OrderByDescending(op => op.Length).ToList();
            }
        }

        private AuditInfo Info { get; set; }

        public string GetTopMostAuditLabel()
        {
            // Returns the label of the first part, which is the top entry of the flat list.
            return Info.Parts[0].AuditLabel;
        }

        public bool IsFormulaWithoutBreakdown()
        {
            // Exactly one part means the formula has no breakdown beneath it.
            return Info.Parts.Count == 1;
        }

        private ICommand _launchCompanyInfoDialog;

        public ICommand LaunchCompanyInfoDialog
        {
            get
            {
                // The command is created on first access and cached, so bindings always get the
                // same instance.
                return _launchCompanyInfoDialog ?? (_launchCompanyInfoDialog = new RelayCommand(o =>
                {
                    try
                    {
                        if (!string.IsNullOrEmpty(CompanyReportSyvarelUrl))
                        {
                            ServiceManager.Syvarel(CompanyReportSyvarelUrl);
                            TPLogger.LogSidebarEvent("DetailCompanyInfoLink");
                        }
                    }
                    catch (Exception ex)
                    {
                        TPLogger.Error(ex);
                    }
                }));
            }
        }

        private ICommand _volatileCodeCheckCommand;

        public ICommand VolatileCodeCheckCommand
        {
            get
            {
                return _volatileCodeCheckCommand ?? (_volatileCodeCheckCommand = new RelayCommand(o =>
                {
                    RunVolatileCodeCheck();
                }));
            }
        }

        private static void RunVolatileCodeCheck()
        {
            try
            {
                // BeginInvoke queues the action at Normal priority, so the command handler returns
                // before the action runs. The try only wraps the scheduling call.
                Dispatcher.CurrentDispatcher.BeginInvoke(
                    DispatcherPriority.Normal,
                    new Action(() =>
                    {
                        Coi.ExecuteCoiAction("LEO.VolatileCodeCheck");
                    }));
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private BaseFormulaParser InputFormula { get; set; }

        private void Initialize()
        {
            // Only an ExcelFormulaParser supplies the now-derived flag. For other parsers it stays
            // false.
            var excelFormula = InputFormula as ExcelFormulaParser;
            if (excelFormula != null)
            {
                HasNowDerivedInputs = excelFormula.HasNowDerivedInputs;
            }

            // Clears the static current HTML report node. The first report node created below then
            // opens itself, instead of a node from an earlier tree staying current.
            AuditTreeDetailHtmlReportViewModel.Reset();

            // Both counters start at -1 under a synthetic root, so a level-0 part becomes a child
            // of that root. Each tree keeps its own counter and last node.
            int level = -1,
                levelRelatedFormulas = -1;
            AuditTreeViewModelBase root = AuditTreeViewModelBase.CreateNew(null, new AuditPart(), this),
                last = root;
            RelatedFormulasViewModel rootFormulas = new RelatedFormulasViewModel(true, new AuditPart()),
                lastFormulas = rootFormulas;

            foreach (AuditPart part in Info.Parts)
            {
                // A null parent means the level skipped ahead. The part is then left out of the
                // breakdown, and last does not change.
                TreeViewViewModelBase parent = FindParentNode(part, last, ref level);
                if (parent != null)
                {
                    last = AuditTreeViewModelBase.CreateNew(parent, part, this);
                }

                // Only parts with an FQL formula go into the related-formulas tree, which is
                // placed by its own level counter.
                if (!string.IsNullOrEmpty(part.FqlFormula))
                {
                    parent = FindParentNode(part, lastFormulas, ref levelRelatedFormulas);
                    if (parent != null)
                    {
                        lastFormulas = new RelatedFormulasViewModel(parent, false, part);
                    }
                }
            }

            AuditBreakdown = root;

            // If there are several top-level children or a nested formula, the synthetic root
            // becomes a visible node labelled with the whole formula and its value. If it is FDS
            // Live with children, the root value is blanked. If there is a single top-level child
            // with no children, that leaf is shown directly in place of the root.
            if (root.Children.Count > 1 || Info.HasNestedFormula)
            {
                root.Value = Info.Value;
                root.Label = Info.Formula;
                root.IsLabelFormula = true;
            }
            else if (root.HasChildren && InputFormula.IsFdsLive)
            {
                ((AuditTreeViewModel)AuditBreakdown).Value = string.Empty;
            }
            else if (root.HasChildren && root.Children[0].Children.Count == 0)
            {
                AuditBreakdown = root.Children[0];
            }

            // Duplicates are removed before expanding, so only the remaining children get
            // expanded.
            rootFormulas.RemoveDuplicateChildren();
            rootFormulas.ExpandChildren(true);

            RelatedFormulas = rootFormulas;

            if (Info.SecondaryItems != null)
            {
                // LowerTreeView stays null when there are no secondary items.
                LowerTreeView = new AuditControlLowerTreeViewViewModel(Info.SecondaryItems);
            }

            ReferencesUsed = new ReferencesUsedViewModel(InputFormula.ReferencesUsed);

            RegionalSettings.UpdateCultureInfo();
        }

        /// <summary>
        /// Returns the parent for a part and updates level to that part's depth. If the part is one
        /// level deeper, the last node is the parent. If it is at the same level or shallower, the
        /// method climbs from last's parent. For example, with level 2 and a level-0 part, it
        /// climbs twice to reach the root and leaves level at 0. A jump of more than one level logs
        /// an error and returns null.
        /// </summary>
        private TreeViewViewModelBase FindParentNode(AuditPart part, TreeViewViewModelBase last, ref int level)
        {
            TreeViewViewModelBase parent = null;
            if (part.Level == level + 1)
            {
                parent = last;
                level++;
            }
            else if (part.Level <= level) // traverse upwards until parent is found
            {
                // Starting from last's parent handles the sibling case, where part.Level equals
                // level and the loop does not run.
                parent = last.Parent;
                while (part.Level < level)
                {
                    parent = parent.Parent;
                    level--;
                }
            }
            else
            {
                TPLogger.Error(String.Format("Invalid audit tree structure :: Formula = {0} :: ID = {1}", Formula, Symbol));
            }
            return parent;
        }

        private static bool AlmostEquals(double a, double b)
        {
            // Uses an absolute tolerance of 1e-7 on the rounded values.
            return Math.Abs(a - b) < .0000001;
        }

        private static bool CloseEnough(double a, double b)
        {
            // Rounds both values to 2, 3 and then 4 decimals, away from zero, and returns true if
            // any one precision agrees. For example, 1.234 and 1.2344 both round to 1.23, so they
            // match. 1.25 and 1.2449 give 1.25 and 1.24, then 1.25 and 1.245, then 1.25 and
            // 1.2449, so they never match.
            for (int i = 2; i <= 4; i++)
            {
                if (AlmostEquals(
                    Math.Round(
                        a,
                        i,
                        MidpointRounding.AwayFromZero),
                        Math.Round(b, i, MidpointRounding.AwayFromZero)))
                    return true;
            }
            return false;
        }

        private bool IsStaleCydadexCell()
        {
            // An ALVATEC table cell counts as fresh only when its audit formula text starts with
            // the refresh marker.
            return !Info.Formula.StartsWith("Refreshed at");
        }

        private bool CheckForStaleData()
        {
            // If there is no host app, the formula is part of a larger expression, or it is FDS
            // Live, the data is reported as not stale.
            if (!AppDependentObjectFactory.IsAppAvailable
                || InputFormula.IsPartOfExpression
                || InputFormula.IsFdsLive)
            {
                return false;
            }
            if (InputFormula.FormulaContext == BaseFormulaParser.Context.Cydadex)
            {
                return IsStaleCydadexCell();
            }
            try
            {
                var selectionValue = InputFormula.SelectionValue;
                double doubleCellValue, doubleAuditValue;
                bool isSelectionParseableAsDouble, isValueParseableAsDouble;
                // Both strings are parsed inside the CultureContext.US scope, so the cell text and
                // the audit text follow the same number rules.
                using (CultureContext.US)
                {
                    isValueParseableAsDouble = double.TryParse(Info.Value, out doubleAuditValue);
                    isSelectionParseableAsDouble = double.TryParse(selectionValue, out doubleCellValue);
                }
                if (isSelectionParseableAsDouble && isValueParseableAsDouble)
                {
                    // When both values are numeric, the result is stale only if no rounding
                    // precision from 2 to 4 agrees.
                    return !CloseEnough(doubleCellValue, doubleAuditValue);
                }
                // The data is fresh when the audit number, formatted with the cell's custom
                // format, reproduces the cell text exactly.
                if (isValueParseableAsDouble && !string.IsNullOrEmpty(InputFormula.CustomFormat) && doubleAuditValue.ToString(InputFormula.CustomFormat) == selectionValue)
                {
                    return false;
                }
                double doubleCellValueAsPct;
                // Cell text such as "12.5%" becomes 12.5, then 0.125, before it is compared with
                // the audit value.
                if (selectionValue.Contains('%') && double.TryParse(selectionValue.Replace("%", ""), out doubleCellValueAsPct))
                {
                    doubleCellValueAsPct /= 100.0;
                    return !CloseEnough(doubleCellValueAsPct, doubleAuditValue);
                }
                // An audit value of "-" counts as fresh when the formula uses a custom NA, or when
                // Excel's active cell holds NA.
                if (Info.Value == "-" && InputFormula.IsCustomNa)
                {
                    return false;
                }
                if (Info.Value == "-" && Globals.OfficeAppInfo.Name == "Microsoft Excel"
                    && Globals.ExcelApplication.IsActiveCellNA)
                {
                    return false;
                }
                // After the tests above, a value where only one side parses as a number is stale.
                if (isValueParseableAsDouble || isSelectionParseableAsDouble)
                {
                    return true;
                }

                if (!string.IsNullOrEmpty(InputFormula.CustomFormat))
                {
                    // Uppercases each 'm', because .NET date formats read lowercase m as minutes
                    // and MM as month. For example, "dd/mm/yyyy" becomes "dd/MM/yyyy".
                    string excelFormat = "";
                    foreach (char letter in InputFormula.CustomFormat)
                    {
                        if (letter == 'm')
                        {
                            excelFormat += char.ToUpper(letter);
                        }
                        else
                        {
                            excelFormat += letter;
                        }
                    }

                    DateTime date;
                    //Fql Audit Data is in MM/DD/YYYY Format --> Excel with Locals: da-DK, sv-SE, cs-CZ will display dd/MM/yyyy in cell value.
                    if (DateTime.TryParseExact(Info.Value, "MM/dd/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
                        && date.ToString(excelFormat) == selectionValue)
                    {
                        return false;
                    }
                    // If the month-first reading did not reproduce the cell text, the day-first
                    // reading is tried as well.
                    if (DateTime.TryParseExact(Info.Value, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
                        && date.ToString(excelFormat) == selectionValue)
                    {
                        return false;
                    }
                }

                // The last fallback compares the raw cell text with OriginalValue, not with Value.
                return selectionValue != Info.OriginalValue;
            }
            catch (Exception ex)
            {
                // Any exception is logged and the data is reported as not stale.
                TPLogger.Error(ex);
                return false;
            }
        }
    }
}

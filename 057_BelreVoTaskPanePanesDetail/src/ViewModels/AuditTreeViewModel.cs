/*
 * Provides the tree nodes of the audit breakdown. The CreateNew factory first logs the part's
 * LogInfo event, then picks the node type. A source-link node is made when the part has a Syvarel
 * value and the inputs are not now-derived, an HTML-report node when the part has a non-empty
 * report state, and a plain node otherwise. The base constructor strips a leading operator from
 * the label, using the owner's longest-first operator list, and binds expand state to the shared
 * static setting. HTML-report nodes share a static Current so that only one shows its report at a
 * time. The shown node pushes its report name and state into the owning AuditInfoViewModel.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class AuditTreeViewModelBase : TreeViewViewModelBase
    {
        internal static AuditTreeViewModelBase CreateNew(TreeViewViewModelBase parent, AuditPart data, AuditInfoViewModel info)
        {
            LogAuditInfoDetails(data);

            // The source-link check comes first, so it wins when a part also has an HTML report
            // state.
            if (!string.IsNullOrEmpty(data.Syvarel) && !info.HasNowDerivedInputs)
            {
                return new AuditTreeSourceLinkViewModel(parent, data, info);
            }

            if (data.HtmlReportState != null && data.HtmlReportState.Count > 0)
            {
                return new AuditTreeDetailHtmlReportViewModel(parent, data, info);
            }

            return new AuditTreeViewModel(parent, data, info);
        }

        public string Label
        {
            get { return Part.AuditLabel; }
            set { Part.AuditLabel = value; }
        }
        public string Operator { get; private set; }

        protected string ParseAuditLabelForOperator(string auditLabel)
        {
            // Returns the first operator in the list that the label starts with, which is the
            // longest one because of the sort. It returns an empty string when nothing matches or
            // the list is null.
            if (string.IsNullOrEmpty(auditLabel) || AuditInfoVm.SortedOperatorList == null) return string.Empty;
            foreach (string op in AuditInfoVm.SortedOperatorList)
            {
                if ((op != null) && auditLabel.StartsWith(op))
                {
                    return op;
                }
            }
            return string.Empty;
        }
        protected AuditInfoViewModel AuditInfoVm { get; set; }
        public bool IsLabelFormula { get; set; }
        public int Level { get { return Part.Level; } }
        public string Value
        {
            get
            {
                // Now-derived inputs mask every node's value as "#VALUE!". The setter still writes
                // the underlying part.
                return (AuditInfoVm.HasNowDerivedInputs) ? @"#VALUE!" : Part.Value;
            }
            set { Part.Value = value; }
        }
        public bool IsSourceLink
        {
            get { return !string.IsNullOrEmpty(Part.Syvarel) && !AuditInfoVm.HasNowDerivedInputs; }
        }

        public string HtmlReportName
        {
            get
            {
                // Falls back to the generic detail-report resource name when the state has no
                // report-name key.
                return Part.HtmlReportState.ContainsKey("SIDEBAR_HTML_REPORT_NAME")
                    ? Part.HtmlReportState["SIDEBAR_HTML_REPORT_NAME"].ToString()
                    : Properties.Resources.DetailReport;
            }
        }
        public string DraggableFqlFormula
        {
            get { return Part.FqlFormulaWithArgs; }
            set { Part.FqlFormulaWithArgs = value; }
        }
        public Dictionary<string, object> HtmlReportState { get { return Part.HtmlReportState; } }

        public string ClickHereMessage { get { return Properties.Resources.ClickHereToView + HtmlReportName; } }
        public string SeeBelowMessage { get { return Properties.Resources.SeeBelowFor + HtmlReportName; } }
        public string Tooltip { get { return Part.Tooltip; } }
        public bool IsTooltipAvailable { get { return !string.IsNullOrEmpty(Tooltip); } }

        protected override string UsageLogPrefix { get { return "DetailAuditInfo"; } }

        private ICommand _launchSourceDocument;

        public ICommand LaunchSourceDocument
        {
            get
            {
                return _launchSourceDocument ?? (_launchSourceDocument = new RelayCommand(o =>
                {
                    try
                    {
                        if (!String.IsNullOrEmpty(Part.Syvarel))
                        {
                            ServiceManager.Syvarel(Part.Syvarel);
                            TPLogger.LogSidebarEvent("DetailLaunchSourceDocument");
                        }
                    }
                    catch (Exception ex)
                    {
                        TPLogger.Error(ex);
                    }
                }));
            }
        }

        private static void LogAuditInfoDetails(AuditPart data)
        {
            // An entry whose key equals "EventType", in any case, supplies the event name. Every
            // other entry becomes a dimension. Nothing is logged without an event type.
            if (data.LogInfo != null && data.LogInfo.Count != 0)
            {
                var dims = new Dictionary<string, string>();
                string eventType = "";
                foreach (var kv in data.LogInfo)
                {
                    if (kv.Key.Equals("EventType", StringComparison.OrdinalIgnoreCase))
                    {
                        eventType = kv.Value;
                        continue;
                    }
                    dims.Add(kv.Key, kv.Value);
                }

                if (!string.IsNullOrEmpty(eventType))
                {
                    TPLogger.LogSidebarEvent(eventType, dims);
                }
            }
        }

        /// <summary>
        /// The base receives a getter and setter bound to the static AuditExpandCollapseAll, so
        /// every node reads and writes the same setting.
        /// </summary>
        protected AuditTreeViewModelBase(TreeViewViewModelBase parent, AuditPart data, AuditInfoViewModel info)
            : base(parent, () => AuditInfoViewModel.AuditExpandCollapseAll, value => AuditInfoViewModel.AuditExpandCollapseAll = value)
        {
            Part = data;
            // Must be set before parsing below, because ParseAuditLabelForOperator reads
            // AuditInfoVm.
            AuditInfoVm = info;

            if (!string.IsNullOrEmpty(data.AuditLabel))
            {
                string op = ParseAuditLabelForOperator(data.AuditLabel);
                // The Label setter writes back into Part.AuditLabel, so the stripped text replaces
                // the original in the part. For example, "+ Revenue" with operator "+" becomes
                // Label "Revenue" and Operator "+". An empty label leaves Operator null.
                Label = string.IsNullOrEmpty(op)
                    ? data.AuditLabel.Trim()
                    : data.AuditLabel.Remove(0, op.Length).Trim();
                Operator = op;
            }
        }

        protected AuditPart Part { get; set; }
    }

    public class AuditTreeViewModel : AuditTreeViewModelBase
    {
        public AuditTreeViewModel(TreeViewViewModelBase parent, AuditPart data, AuditInfoViewModel info)
            : base(parent, data, info)
        {
        }
    }

    public class AuditTreeSourceLinkViewModel : AuditTreeViewModelBase
    {
        public AuditTreeSourceLinkViewModel(TreeViewViewModelBase parent, AuditPart data, AuditInfoViewModel info)
            : base(parent, data, info)
        {
        }
    }

    public class AuditTreeDetailHtmlReportViewModel : AuditTreeViewModelBase
    {
        private bool _isShowingDetailHtmlReport;
        /// <summary>
        /// Static, so it is shared by every instance. It holds the node whose report is shown, and
        /// it is cleared by Reset before each tree build.
        /// </summary>
        private static AuditTreeDetailHtmlReportViewModel Current { get; set; }
        private readonly AuditInfoViewModel _info;
        public AuditTreeDetailHtmlReportViewModel(TreeViewViewModelBase parent, AuditPart data, AuditInfoViewModel info)
            : base(parent, data, info)
        {
            _info = info;
            // The first report node created after Reset opens itself. Later ones start hidden.
            if (Current == null)
            {
                ToggleDetailHtmlReport();
            }
        }
        public bool IsShowingDetailHtmlReport
        {
            get { return _isShowingDetailHtmlReport; }
            private set
            {
                if (value == _isShowingDetailHtmlReport) return;
                _isShowingDetailHtmlReport = value;
                OnPropertyChanged("IsShowingDetailHtmlReport");
            }
        }

        public static void Reset()
        {
            Current = null;
        }

        private ICommand _loadDetailHtmlReport;
        public ICommand LoadDetailHtmlReport
        {
            get
            {
                return _loadDetailHtmlReport ?? (_loadDetailHtmlReport = new RelayCommand(o =>
                {
                    try
                    {
                        ToggleDetailHtmlReport();
                        TPLogger.LogSidebarEvent("ToggleDetailHtmlReport");
                    }
                    catch (Exception ex)
                    {
                        TPLogger.Error(ex);
                    }
                }));
            }
        }

        private void ToggleDetailHtmlReport()
        {
            if (Current != null)
            {
                // Hides the previous node before this one becomes current. Calling this on the
                // node that is already current sets its flag false and then true, so it stays
                // shown.
                Current.IsShowingDetailHtmlReport = false;
            }
            Current = this;
            IsShowingDetailHtmlReport = true;

            // Setting these properties on the owner raises its change notifications, so the pane
            // follows the selected report.
            _info.HtmlReportName = HtmlReportName;
            _info.HtmlReportState = HtmlReportState;
        }
    }
}

/*
 * Display title that is either a fixed string or a label resolved lazily through a chart.
 * CreateUnresolvedTitle stores the raw label and the parent object name; the first GetReportTitle
 * call sends them to the chart's "ResolveString" object action, caches the result with null turned
 * into empty, and clears the flag. Later calls return the cached text without calling the chart.
 * CreateTitle and Default need no chart, because their titles are never resolved.
 */
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    public class ReportViewTitle
    {
        private readonly IChartWrapper _chart;
        private readonly string _parentObjectName;
        private string _labelString;

        /// <summary>
        /// True only for titles from CreateUnresolvedTitle until the first successful resolve;
        /// _chart is read only while it is true.
        /// </summary>
        private bool _needsResolve;

        public string GetReportTitle()
        {
            if (_needsResolve)
            {
                // The parent object name selects the chart object, and the raw label is passed as
                // the action's argument.
                string newLabel = _chart.ObjectAction<string>(
                    _parentObjectName,
                    ActionFlags.ACTION_NO_FLAGS,
                    "ResolveString",
                    _labelString);

                if (newLabel == null)
                {
                    newLabel = string.Empty;
                }

                // The flag is cleared only after the call returns, so if ObjectAction throws, the
                // next GetReportTitle tries again.
                _needsResolve = false;
                _labelString = newLabel;
            }

            return _labelString;
        }

        private ReportViewTitle(string labelString, bool needsResolve, string parentObjectName, IChartWrapper chart)
        {
            Contract.Requires(labelString != null);
            Contract.Requires(parentObjectName != null);

            _chart = chart;
            _needsResolve = needsResolve;
            _labelString = labelString;
            _parentObjectName = parentObjectName;
        }

        public static ReportViewTitle CreateUnresolvedTitle(string labelString, string parentObjectName, IChartWrapper chart)
        {
            Contract.Requires(labelString != null);
            Contract.Requires(parentObjectName != null);
            Contract.Requires(chart != null);
            return new ReportViewTitle(labelString, true, parentObjectName, chart);
        }

        public static ReportViewTitle CreateTitle(string displayString)
        {
            Contract.Requires(displayString != null);
            // Passing a null chart is fine here, because needsResolve is false and _chart is never
            // read.
            return new ReportViewTitle(displayString, false, string.Empty, null);
        }

        /// <summary>
        /// One shared instance with an empty fixed title.
        /// </summary>
        public static readonly ReportViewTitle Default = CreateTitle(string.Empty);
    }
}

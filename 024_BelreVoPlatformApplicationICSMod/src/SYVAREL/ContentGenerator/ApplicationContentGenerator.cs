using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.IO;
using System.Windows;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.ApplicationInterface;
using log4net;
using EnumExtensionMethods = BelreVo.Platform.Application.ICS.Core.EnumExtensionMethods;
using LoggingConstants = BelreVo.Platform.Application.ICS.Model.Logging.LoggingConstants;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator
{
    /// <summary>
    ///     Allows extraction of ApplicationContent from Application.Arguments
    /// </summary>
    public static class ApplicationContentGenerator
    {
        private const string NameKey = "NAME";
        private const string ActionKey = "ACTION";
        private const string ChartPathKey = "CHART";
        private const string StylesetPathKey = "STYLESET";
        private const string ChartlistPathKey = "CHARTLIST";
        private const string PaneKey = "PANE";
        private const string NewTabKey = "NEWTAB";
        private const string AllChartsChartlistPath = "AllCharts";

        /// <summary>
        /// Read once, on first use, from the user-level environment variable; only the exact value
        /// "1" enables the troubleshooting log.
        /// </summary>
        private static readonly BelreVo.Utilities.Atlas.Lazy<bool> OutputDebugInfo = new BelreVo.Utilities.Atlas.Lazy<bool>(() =>
        {
            var eventValue = System.Environment.GetEnvironmentVariable("ICS_ENABLE_SYVAREL_DEBUG_INFO", System.EnvironmentVariableTarget.User);
            return eventValue == "1";
        });

        /// <summary>
        /// Evaluated once; empty when no log directory is available.
        /// </summary>
        private static readonly BelreVo.Utilities.Atlas.Lazy<string> OutputLogFilePath = new BelreVo.Utilities.Atlas.Lazy<string>(() =>
        {
            string userLogDir;
            if (!AlvatecFileLocationsWrapper.TryGetLogDirectory(out userLogDir))
            {
                return string.Empty;
            }

            return Path.Combine(userLogDir, "IcsSyvarelArguments.txt");
        });

        // Used by external scripts to log activities
        private const string ActiveSymbolsKey = "ACTIVEPORTFOLIO";
        private static readonly ILog Log = LogManager.GetLogger(typeof(ApplicationContentGenerator));

        /// <summary>
        ///     If there is a valid action then tries to build an ApplicationContent object
        /// </summary>
        /// <exception cref="ArgumentNullException">Thrown if any of the input paramters is null</exception>
        /// <exception cref="SyvarelException">
        ///     Thrown under generic circumstances when exceptions
        ///     bubble up from processed content
        /// </exception>
        /// <param name="applicationState">arguments of form [ARG=VAL]</param>
        /// <param name="chartType">The default chart type used if the CHART parameter is not specified</param>
        /// <param name="logInfoManager">Used to capture informational events that help improve diagnosability in the future</param>
        /// <returns>The content object</returns>
        public static ApplicationContent ExtractApplicationContentFromState(IApplicationState applicationState, ChartType chartType, ILogInfoManager logInfoManager)
        {
            Contract.Requires(applicationState != null);
            Contract.Requires(logInfoManager != null);

            // Wraps the state so every argument read can later be dumped to the troubleshooting
            // log and the info log.
            var state = new ApplicationStateLogger(applicationState);
            SyvarelAction action;

            try
            {
                // No ACTION and no CHART means this is not a directive, so null is returned
                // instead of throwing.
                if (!TryExtractAction(state, out action))
                {
                    return null;
                }

                if (action == SyvarelAction.Unknown)
                {
                    return null;
                }

                var content = new ApplicationContent(
                    ChartContentGenerator.ExtractChartContent(state, chartType),
                    action);

                AddOptionalContents(state, content);

                // Called only after all content has been extracted, so the access log lists every
                // argument that was read.
                OutputAccessedArguments(state, null);
                LogApplicationContent(state, logInfoManager);

                return content;
            }
            catch (Exception e)
            {
                // The log is written before rethrowing so the failing arguments and the message
                // are recorded too.
                OutputAccessedArguments(state, e);
                // Wraps any failure in an SyvarelException; the return below only satisfies the
                // compiler if the call rethrows.
                Log.LogExceptionAndRethrow("Could not create SYVAREL directive", e, (s, exception) => new SyvarelException(s, exception));
                return null;
            }
        }

        private static void LogApplicationContent(ApplicationStateLogger state, ILogInfoManager logInfoManager)
        {
            Contract.Requires(state != null);
            Contract.Requires(logInfoManager != null);

            // Copied so the portfolio entry added below does not change the logger's own record.
            var logInfo = state.GetAccessDictionaryCopy();

            // dump all active tickers, seperated by ' - '
            object[] activeTickers;
            if (state.Read(ActiveSymbolsKey, out activeTickers))
            {
                logInfo[ActiveSymbolsKey] = string.Join(" - ", activeTickers);
            }

            logInfoManager.AddEntry(LoggingConstants.ApplicationState, logInfo);
        }

        /// <summary>
        ///     Extracts optional syvarel content, these optional content once exist will override defaults.
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="content">The content. Passed in so that we don't have to worry about what properties will need to be overwriten</param>
        public static void AddOptionalContents(IApplicationState state, ApplicationContent content)
        {
            string name;
            if (TryExtractName(state, out name))
            {
                content.ChartName = name;
            }

            string paneId;
            if (TryExtractPaneId(state, out paneId))
            {
                content.PaneId = paneId;
            }

            bool loadInNewTab;
            if (TryExtractLoadInNewTab(state, out loadInNewTab))
            {
                content.LoadTabOption = loadInNewTab ? NewTabOptions.NewTab : NewTabOptions.CurrentTab;
            }

            FilePathInfo chartPath;
            // OPEN without a usable CHART path is an error; other actions keep the chart path they
            // already have.
            if (TryExtractChartPath(state, out chartPath))
            {
                content.ChartPath = chartPath;
            }
            else if (content.Action == SyvarelAction.OpenChart)
            {
                throw new ArgumentException("Must provide a chart file path.");
            }

            FilePathInfo stylesetPath;

            // CHARTLIST=AllCharts (case-insensitive) selects the all-charts view, and no chart
            // list file path is then read.
            if (UseAllChartsViewAsChartlist(state))
            {
                content.LoadAllChartsViewAsChartlist = true;
            }
            else
            {
                FilePathInfo chartlistPath;
                if (TryExtractChartlistPath(state, out chartlistPath))
                {
                    content.ChartlistPath = chartlistPath;
                }
            }

            if (TryExtractStylesetPath(state, out stylesetPath))
            {
                content.StyleSetPath = stylesetPath;
            }
        }

        /// <summary>
        ///     Attempts to convert action string to a SyvarelAction
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="action">The extracted action</param>
        /// <returns>True if there was an action specification</returns>
        /// <exception cref="ArgumentException">Action cannot be recognized</exception>
        public static bool TryExtractAction(this IApplicationState state, out SyvarelAction action)
        {
            action = SyvarelAction.Unknown;
            string value;
            if (state.Read(ActionKey, out value))
            {
                SyvarelAction result;
                // The ACTION value is matched case-insensitively against the enum descriptions; an
                // unrecognised value throws instead of being ignored.
                if (EnumExtensionMethods.TryGetEnumFromDescription(typeof(SyvarelAction), value.ToUpper(CultureInfo.InvariantCulture), out result))
                {
                    action = result;
                }
                else
                {
                    throw new ArgumentException(string.Format("Action type {0} cannot be recongnized.", value));
                }
            }

            // A CHART argument without ACTION implies OPEN.
            if (action == SyvarelAction.Unknown)
            {
                if (state.Read(ChartPathKey, out value))
                {
                    action = SyvarelAction.OpenChart;
                }
            }

            return action != SyvarelAction.Unknown;
        }

        /// <summary>
        ///     Attempts to extract the PaneId
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="paneId">The extracted PaneId</param>
        /// <returns>True if there was a PaneId specification</returns>
        public static bool TryExtractPaneId(IApplicationState state, out string paneId)
        {
            paneId = string.Empty;
            string value;
            if (!state.Read(PaneKey, out value))
            {
                return false;
            }

            // Only four pane names are accepted, matched case-insensitively, and normalised to
            // their canonical casing; any other value throws.
            paneId = "Pane." + value;

            if (paneId.Equals("Pane.Charts", StringComparison.OrdinalIgnoreCase))
            {
                paneId = "Pane.Charts";
            }
            else if (paneId.Equals("Pane.PlotOptions", StringComparison.OrdinalIgnoreCase))
            {
                paneId = "Pane.PlotOptions";
            }
            else if (paneId.Equals("Pane.Drawing", StringComparison.OrdinalIgnoreCase))
            {
                paneId = "Pane.Drawing";
            }
            else if (paneId.Equals("Pane.ChartLabels", StringComparison.OrdinalIgnoreCase))
            {
                paneId = "Pane.ChartLabels";
            }
            else
            {
                throw new SyvarelException(string.Format("PANE='{0} not recognized.", paneId));
            }

            return true;
        }

        /// <summary>
        ///     Attempts to extract whether or not to load the chart in a new tab
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="loadInNewTab">The extracted LoadInNewTab</param>
        /// <returns>True if there was a NewTab specification</returns>
        public static bool TryExtractLoadInNewTab(IApplicationState state, out bool loadInNewTab)
        {
            return state.Read(NewTabKey, out loadInNewTab);
        }

        /// <summary>
        ///     Attempts to extract the user specified name of the chart
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="name">The extracted chart name</param>
        /// <returns>True if there was a name specification</returns>
        public static bool TryExtractName(IApplicationState state, out string name)
        {
            return state.Read(NameKey, out name);
        }

        /// <summary>
        ///     Attempts to extract the stylesetPath
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="path">The extracted path</param>
        /// <returns>
        ///     True if there was a StylesetPath specification.
        ///     If false path equals <see cref="FilePathInfo.Empty" />
        /// </returns>
        public static bool TryExtractStylesetPath(IApplicationState state, out FilePathInfo path)
        {
            // The .XMLSS suffix is stripped from the name with a case-sensitive check, so ".xmlss"
            // stays in the name.
            var result = TryExtractPath(state, StylesetPathKey, ".XMLSS", out path);
            if (path.Name.EndsWith(".XMLSS"))
            {
                path.Name = path.Name.Substring(0, path.Name.Length - ".XMLSS".Length);
            }

            return result;
        }

        private static bool UseAllChartsViewAsChartlist(IApplicationState state)
        {
            string chartlistPathIsAllCharts;
            if (state.Read(ChartlistPathKey, out chartlistPathIsAllCharts)
                && chartlistPathIsAllCharts.Equals(AllChartsChartlistPath, StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        ///     Attempts to extract the chartlistPath
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="path">The extracted path</param>
        /// <returns>
        ///     True if there was a ChartlistPath specification.
        ///     If false path equals <see cref="FilePathInfo.Empty" />
        /// </returns>
        public static bool TryExtractChartlistPath(IApplicationState state, out FilePathInfo path)
        {
            return TryExtractPath(state, ChartlistPathKey, ".ICS_CL", out path);
        }

        /// <summary>
        ///     Attempts to extract the chartPath
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="path">The extracted path</param>
        /// <returns>
        ///     True if there was a ChartPath specification.
        ///     If false path equals <see cref="FilePathInfo.Empty" />
        /// </returns>
        public static bool TryExtractChartPath(this IApplicationState state, out FilePathInfo path)
        {
            return TryExtractPath(state, ChartPathKey, ".ICS_CHART", out path);
        }

        /// <summary>
        ///     Attempts to extract a file's path
        /// </summary>
        /// <param name="state">Arguments of form [ARG=VAL]</param>
        /// <param name="key">The key associated with the path argument</param>
        /// <param name="signature">The file signature</param>
        /// <param name="path">The extracted path</param>
        /// <returns>
        ///     True if there was a key specification. In error cases or when not specified
        ///     path equals <see cref="FilePathInfo.Empty" />
        /// </returns>
        /// <exception cref="ArgumentNullException">Thrown if any of the input variables are null</exception>
        public static bool TryExtractPath(IApplicationState state, string key, string signature, out FilePathInfo path)
        {
            path = FilePathInfo.Empty;
            string value;
            if (!state.Read(key, out value))
            {
                return false;
            }

            // A value that cannot be parsed as a path returns false, the same as a missing key, so
            // callers cannot tell the two apart.
            if (GuiPath.TryParseFilePathInfo(value, GuiPathStyle.NoSignature, out path))
            {
                path.Signature = signature;
                return true;
            }

            return false;
        }

        // This function is used for troubleshooting
        private static void OutputAccessedArguments(IApplicationState state, Exception exception)
        {
            if (!(bool)OutputDebugInfo)
            {
                return;
            }

            var recordableState = state as ApplicationStateLogger;
            if (recordableState == null)
            {
                return;
            }

            try
            {
                // The file is appended to, never overwritten. Writing and opening errors are shown
                // to the user instead of propagating, so troubleshooting never breaks the
                // directive.
                using (var writer = File.AppendText((string)OutputLogFilePath))
                {
                    var log = recordableState.GetAccessLog();
                    if (string.IsNullOrEmpty(log))
                    {
                        return;
                    }

                    writer.Write(DateTime.Now.ToString(CultureInfo.InvariantCulture));
                    writer.Write(writer.NewLine);
                    writer.Write(log);
                    writer.Write(writer.NewLine);
                    if (exception != null)
                    {
                        writer.Write(exception.Message);
                        writer.Write(writer.NewLine);
                    }
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "SYVAREL Debug Information", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }
    }
}

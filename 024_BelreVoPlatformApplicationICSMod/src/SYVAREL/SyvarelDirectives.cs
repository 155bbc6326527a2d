using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SYVAREL.ContentGenerator;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL
{
    /// <summary>
    /// Content is null when the state holds no SYVAREL directives; IsLoadedFromSyvarel depends on that.
    /// </summary>
    public class SyvarelDirectives
    {
        public readonly SyvarelContent.ApplicationContent Content;

        /// <summary>
        /// Does the state contain any SYVAREL directives?
        /// </summary>
        public bool IsLoadedFromSyvarel { get { return Content != null; } }

        /// <summary>
        /// Initialize SYVAREL directives from the app state, i.e. populate it with the key-pair values within the
        /// IApplicationState transformed to a ContentState structure.
        /// </summary>
        /// <param name="state"></param>
        /// <param name="chartType"></param>
        public SyvarelDirectives(IApplicationState state, ILogInfoManager logInfoManager, ChartType chartType = ChartType.UNKNOWN)
        {
            // Only state is required; logInfoManager is passed on to the generator without a
            // check.
            Contract.Requires(state != null);

            var localState = state;
            var localLogInfoManager = logInfoManager;

            Content = ApplicationContentGenerator.ExtractApplicationContentFromState(localState, chartType: chartType, logInfoManager: localLogInfoManager);
        }

        #region Public Static Functions

        /// <summary>
        /// Cheaper test than building content: it only checks whether an ACTION or CHART key is
        /// present, not whether that key's value is valid.
        /// </summary>
        public static bool IsLoadedFromSYVAREL(IApplicationState state)
        {
            string tmpString;

            return state.Read(ActionKey, out tmpString) || state.Read(ChartKey, out tmpString);
        }

        #endregion

        #region Constants

        /// <summary>
        /// State keys read by IsLoadedFromSYVAREL and by the content generator; their values are
        /// matched to the text in the directives.
        /// </summary>
        public static readonly string ActionKey = "ACTION";
        public static readonly string ActionNewChartKey = "NEW_CHART";
        public static readonly string ActionNewChartFromKey = "NEW_CHART_FROM";

        public static readonly string ActionOpenChartKey = "OPEN_CHART";

        public static readonly string ChartKey = "CHART";

        #endregion

    }
}

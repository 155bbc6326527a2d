using System;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    /// <summary>
    /// All the content created from processing of all directives
    /// </summary>
    public class ApplicationContent
    {
        #region Constructors
        /// <summary>
        /// The defaults are a new tab, no pane, empty paths and a null ChartName; the directive
        /// processing overwrites only the values it finds.
        /// </summary>
        public ApplicationContent(BaseChartContent chart, SyvarelAction action)
        {
            Contract.Requires(chart != null);

            ChartContent = chart;
            Action = action;
            LoadAllChartsViewAsChartlist = false;
            LoadTabOption = NewTabOptions.NewTab;

            PaneId = string.Empty;
            StyleSetPath = FilePathInfo.Empty;
            ChartlistPath = FilePathInfo.Empty;
            ChartPath = FilePathInfo.Empty;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Action like CHART, NEW_CHART, NEW_CHART_FROM, OPEN_CHART
        /// </summary>
        public readonly SyvarelAction Action;

        /// <summary>
        /// PaneId present in the SYVAREL directives
        /// </summary>
        public string PaneId;

        /// <summary>
        /// Full file path to a style set
        /// </summary>
        public FilePathInfo StyleSetPath;

        /// <summary>
        /// Chartlist full file path
        /// </summary>
        public FilePathInfo ChartlistPath;

        /// <summary>
        /// If all charts view would need to be initialized as a plain chartlist instead of
        /// modifiled IndexedChartlist
        /// </summary>
        public bool LoadAllChartsViewAsChartlist;
        
        /// <summary>
        /// Chart file path and name
        /// </summary>
        public FilePathInfo ChartPath;
        /// <summary>
        /// Not set by the constructor, so it stays null unless a directive provides it.
        /// </summary>
        public string ChartName;

        /// <summary>
        /// For NEW_CHART_FROM there could be possibility to open a tab, exapnd or no
        /// </summary>
        public NewTabOptions LoadTabOption;

        public readonly BaseChartContent ChartContent;

        #endregion
    }
}

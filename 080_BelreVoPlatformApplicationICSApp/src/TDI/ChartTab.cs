namespace BelreVo.Platform.Application.ICS.Application.TDI
{
    using System.Diagnostics.Contracts;
    using ICS.Core;
    using IO;
    using Model.DocumentsManager;
    using Model.Documents;
    using Newtonsoft.Json;

    /// <summary>
    /// A chart tab container holding a label, the chart file paths and the hidden and locked state.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    internal class ChartTab : ObservableBase, IChartTab
    {
        /// <summary>
        /// Private field for <see cref="Label" />
        /// </summary>
        [JsonProperty("Label")]
        private string _label;

        /// <summary>
        /// Private field for <see cref="Chart" />
        /// </summary>
        [JsonProperty("Chart")]
        private FilePathInfo _chart;

        /// <summary>
        /// Private field for <see cref="WorkingChart" />
        /// </summary>
        [JsonProperty("WorkingChart")]
        private FilePathInfo _workingChart;

        /// <summary>
        /// Private field for <see cref="IsHidden" />
        /// </summary>
        [JsonProperty("Hidden")]
        private bool _isHidden;

        /// <summary>
        /// Private field for <see cref="IsLocked" />
        /// </summary>
        [JsonProperty("Locked")]
        private bool _isLocked;

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartTab" /> class.
        /// </summary>
        public ChartTab()
        {
            // With MemberSerialization.OptIn only the fields marked JsonProperty are written.
            // Their JSON names ("Label", "Chart", "WorkingChart", "Hidden", "Locked") must stay as
            // they are for existing data to load. Renaming the fields themselves does not change
            // the JSON. When built through this constructor, _label and _chart stay null unless
            // they are set afterwards.
            _workingChart = FilePathInfo.Empty;
            _isHidden = false;
        }

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>
        /// The label.
        /// </value>
        public string Label
        {
            get
            {
                // This promise holds only once a label has been assigned. An instance made with
                // the parameterless constructor has none until then.
                Contract.Ensures(Contract.Result<string>() != null);
                return _label;
            }

            internal set
            {
                Contract.Requires(value != null);
                SetProperty(ref _label, value);
            }
        }

        /// <summary>
        /// Gets or sets the chart.
        /// </summary>
        /// <value>
        /// The chart.
        /// </value>
        public FilePathInfo Chart
        {
            get { return _chart; }
            internal set { SetProperty(ref _chart, value); }
        }

        /// <summary>
        /// Gets or sets a working version of the chart
        /// </summary>
        public FilePathInfo WorkingChart
        {
            get { return _workingChart; }
            internal set { SetProperty(ref _workingChart, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this instance is hidden.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is hidden; otherwise, <c>false</c>.
        /// </value>
        public bool IsHidden
        {
            get { return _isHidden; }
            internal set { SetProperty(ref _isHidden, value); }
        }


        /// <summary>
        /// Gets or sets a value indicating whether this instance is locked.
        /// </summary>
        /// <value>
        /// <c>true</c> if this instance is locked; otherwise, <c>false</c>.
        /// </value>
        public bool IsLocked
        {
            get { return _isLocked; }
            internal set { SetProperty(ref _isLocked, value); }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartTab" /> class.
        /// </summary>
        /// <param name="label">The label.</param>
        public ChartTab(string label)
        {
            Contract.Requires(label != null);
            _label = label;
            // _isHidden and _isLocked keep their default of false.
            _chart = FilePathInfo.Empty;
            _workingChart = FilePathInfo.Empty;
        }

        /// <summary>
        /// Converts a ChartTab into a ChartDocumentFilePath.
        /// If the tab's WorkingChart file is empty it will produce a document file path that uses the Chart
        /// file's path as both the working and base paths. If the tab's WorkingChart file is not empty, it
        /// will be used as teh working path, and the tab's Chart file will be used as the base path.
        /// </summary>
        /// <param name="tab">The ChartTab to convert</param>
        /// <returns>A ChartDocumentFilePath object</returns>
        public static ChartDocumentFilePath TabToChartDocumentFilePath(IChartTab tab)
        {
            ChartDocumentFilePath filePath;
            // The base path is always Chart. With an empty WorkingChart the result is
            // SinglePath(Chart). Otherwise it is PathWithBaseAndWorkingPaths(Chart, WorkingChart),
            // with the base passed first.
            if(FilePathInfo.IsPathEmpty(tab.WorkingChart))
            {
                filePath = ChartDocumentFilePath.SinglePath(tab.Chart);
            }
            else
            {
                filePath = ChartDocumentFilePath.PathWithBaseAndWorkingPaths(tab.Chart,
                    tab.WorkingChart);
            }

            return filePath;
        }
    }
}

using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
	/// <summary>
	/// Root element of the FDS Chart Template (XML implementation)
	/// </summary>
	[Serializable, XmlRoot("FDSChartTemplate")]
	public class FdsChartTemplateElement
	{
		#region Private declarations

		// ReSharper disable InconsistentNaming

		private HeaderElement header;
		/// <summary>
		/// Every section field is created on first read by its property getter, so a deserialized
		/// template never hands callers a null section.
		/// </summary>
		private FdsVariablesElement fdsVariables;
		private FdsStateElement state;
		private FdsScriptElement script;
		private IcsVariablesElement icsVariables;
		private IcsChartTypeElement chartType;
		private IcsChartEndOfLineMode chartEndOfLineMode;
		private IcsChartModeElement chartMode;
		private IcsSyncModeElement syncMode;
		private ICSChartSpreadOption chartSpreadOption;
		private CompositeOptionsElement _compositeOptions;
		private SeriesDrawingToolsElement seriesDrawingTools;
		private ICSChartOptionsElement _icsChartOptions;
		private SeriesPropertiesInfoElement seriesPropertiesInfo;
		private AlvatecStatsStateElement fdsStatsState;

		private DrawStyleManagersElement _drawStyleManagers;

		#endregion

		#region Public properties

		/// <summary>
		/// Gets or sets the header section.
		/// </summary>
		/// <value>
		/// The header section.
		/// </value>
		[XmlElement("Header")]
		public HeaderElement Header
		{
			// Reading Header stores a new empty HeaderElement, so the serializer writes an empty
			// Header element even when the source XML had none.
			get { return header ?? (header = new HeaderElement()); }
			set { header = value; }
		}

        /// <summary>
        /// Gets or sets the FDS variables.
        /// </summary>
        /// <value>
        /// The FDS variables.
        /// </value>
		[XmlElement("FDSVariables", Namespace = "http://xml.charts.example/schema/active-template/variables/20030317/")]
		public FdsVariablesElement FdsVariables
		{
			// FDSVariables is the only section here with its own namespace; changing that
			// namespace stops existing templates from binding to this property.
			get { return fdsVariables ?? (fdsVariables = new FdsVariablesElement()); }
			set { fdsVariables = value; }
		}

        /// <summary>
        /// Gets or sets the FDS chart state.
        /// </summary>
        /// <value>
        /// The FDS chart state.
        /// </value>
		[XmlElement("FDSState")]
		public FdsStateElement State
		{
			get { return state ?? (state = new FdsStateElement()); }
			set { state = value; }
		}
		
		/// <summary>
		/// FdsChart object with Query and Data
		/// </summary>
		[XmlElement("FDSScript")]
		public FdsScriptElement Script
		{
			// The script getter creates an empty FdsScriptElement, which in turn creates an empty
			// FDSChart, so merely reading Script adds both to the output.
			get { return script ?? (script = new FdsScriptElement()); }
			set { script = value; }
		}

        /// <summary>
        /// Gets or sets the ICS chart variables.
        /// </summary>
        /// <value>
        /// The ICS chart variables.
        /// </value>
		[XmlElement("ICSVariables")]
		public IcsVariablesElement IcsVariables
		{
			get { return icsVariables ?? (icsVariables = new IcsVariablesElement()); }
			set { icsVariables = value; }
		}

        /// <summary>
        /// Gets or sets the type of the chart.
        /// </summary>
        /// <value>
        /// The type of the chart.
        /// </value>
		[XmlElement("ICSChartType")]
		public IcsChartTypeElement ChartType
		{
			get { return chartType ?? (chartType = new IcsChartTypeElement()); }
			set { chartType = value; }
		}

		/// <summary>
		/// Gets or sets the chart end of line mode.
		/// </summary>
		/// <value>
		/// The chart end of line mode.
		/// </value>
		[XmlElement("ICSChartEndOfLineMode")]
		public IcsChartEndOfLineMode ChartEndOfLineMode
		{
			// The same lazy creation applies to every settings section, so each one is written out
			// after any read, even when no value was set.
			get { return chartEndOfLineMode ?? (chartEndOfLineMode = new IcsChartEndOfLineMode()); }
			set { chartEndOfLineMode = value; }
		}

        /// <summary>
        /// Gets or sets the chart mode.
        /// </summary>
        /// <value>
        /// The chart mode.
        /// </value>
		[XmlElement("ICSChartMode")]
		public IcsChartModeElement ChartMode
		{
			get { return chartMode ?? (chartMode = new IcsChartModeElement()); }
			set { chartMode = value; }
		}

        /// <summary>
        /// Gets or sets the synchronize mode.
        /// </summary>
        /// <value>
        /// The synchronize mode.
        /// </value>
		[XmlElement("ICSSyncMode")]
		public IcsSyncModeElement SyncMode
		{
			get { return syncMode ?? (syncMode = new IcsSyncModeElement()); }
			set { syncMode = value; }
		}

        /// <summary>
        /// Gets or sets the chart spread option.
        /// </summary>
        /// <value>
        /// The chart spread option.
        /// </value>
		[XmlElement("ICSChartSpreadOption")]
		public ICSChartSpreadOption ChartSpreadOption
		{
			get { return chartSpreadOption ?? (chartSpreadOption = new ICSChartSpreadOption()); }
			set { chartSpreadOption = value; }
		}

		/// <summary>
		/// Gets or sets the series drawing tools.
		/// </summary>
		[XmlElement("SeriesDrawingTools")]
		public SeriesDrawingToolsElement SeriesDrawingTools
		{
			get { return seriesDrawingTools ?? (seriesDrawingTools = new SeriesDrawingToolsElement()); }
			set { seriesDrawingTools = value; }
		}

		// ReSharper disable once InconsistentNaming

		[XmlElement("CompositeOptions")]
		public CompositeOptionsElement CompositeOptions
		{
			get { return _compositeOptions ?? (_compositeOptions = new CompositeOptionsElement()); }
			set { _compositeOptions = value; }
		}

		// ReSharper disable once InconsistentNaming

		[XmlElement("ICSChartOptions")]
		public ICSChartOptionsElement ChartOptions
		{
			get { return _icsChartOptions ?? (_icsChartOptions = new ICSChartOptionsElement()); }
			set { _icsChartOptions = value; }
		}

		// ReSharper disable once InconsistentNaming

		[XmlElement("DrawStyleManagers")]
		public DrawStyleManagersElement DrawStyleManagers
		{
			get { return _drawStyleManagers ?? (_drawStyleManagers = new DrawStyleManagersElement()); }
			set { _drawStyleManagers = value; }
		}

		/// <summary>
		/// The element name uses mixed case, unlike the upper-case ICS and FDS names beside it; the
		/// serializer matches names exactly.
		/// </summary>
		[XmlElement("SeriesPropertiesInfo")]
		public SeriesPropertiesInfoElement SeriesPropertiesInfo
		{
			get { return seriesPropertiesInfo ?? (seriesPropertiesInfo = new SeriesPropertiesInfoElement()); }
			set { seriesPropertiesInfo = value; }
		}

		/// <summary>
		/// Element names are case sensitive, so FdsStatsState has to stay in this exact mixed case
		/// to bind.
		/// </summary>
		[XmlElement("FdsStatsState")]
		public AlvatecStatsStateElement FdsStatsState
		{
			get { return fdsStatsState ?? (fdsStatsState = new AlvatecStatsStateElement()); }
			set { fdsStatsState = value; }
		}
		// ReSharper restore InconsistentNaming

		#endregion
	}
}

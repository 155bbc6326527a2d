namespace BelreVo.Platform.Application.ICS.General {
	using System;
	using System.Xml.Serialization;
	using BelreVo.Interop.WelleDorUnicode;
	using BelreVo.Platform.Application.ICS.General;

	using System.ComponentModel;
	using BelreVo.Platform.Application.ICS.Core;
	using BelreVo.Platform.Application.ICS.General.Serialization;
	using Newtonsoft.Json;

	/// <summary>
	/// The BelreVo.FDS.Interop.FDSChartUnicode Class defines X axis types.
	/// </summary>
	public enum AxisType
	{
		/// <summary>
		/// Axis is automatic.
		/// </summary>
		[Description("AXIS_AUTO")]
		[TypeAlias("AUTO")]
		[DisplayDescription("Automatic", typeof(GeneralResources))]
		AXIS_AUTO = 0,
		/// <summary>
		/// Axis is on the right.
		/// </summary>
		[Description("AXIS_RIGHT")]
		[TypeAlias("RIGHT")]
		[DisplayDescription("Right", typeof(GeneralResources))]
		AXIS_RIGHT = 1,
		/// <summary>
		/// Axis is on the left.
		/// </summary>
		[DisplayDescription("Left", typeof(GeneralResources))]
		[Description("AXIS_LEFT")]
		[TypeAlias("LEFT")]
		AXIS_LEFT = 2,
		/// <summary>
		/// Axis is on both sides.
		/// </summary>
		[TypeAlias("BOTH")]
		[Description("AXIS_BOTH")]
		[DisplayDescription("Both", typeof(GeneralResources))]
		AXIS_BOTH = 3,
		/// <summary>
		/// Axis is hidden.
		/// </summary>
		[DisplayDescription("Hidden", typeof(GeneralResources))]
		[Description("AXIS_HIDDEN")]
		[TypeAlias("HIDDEN")]
		AXIS_HIDDEN = 4
	};

	/// <summary>
	/// Tabs of the chart options.
	/// </summary>
	public enum COTab
	{
		/// <summary>
		/// Explicit values keep each tab's number fixed even if members are reordered or inserted.
		/// </summary>
		Period = 0,
		IndexRelative = 1,
		Transformations = 2,
		PlotAnnotations = 3,
		SpreadChart = 4,
		AnnotationManager = 5
	};

	/// <summary>
	/// No explicit values, so numbers follow declaration order (HistoricalShares 0 through Log 3),
	/// and inserting a member shifts those after it. The FqlExpression codes are separate and not
	/// in order: 5, 4, 1, 2.
	/// </summary>
	public enum CompositeWeightingOptions
	{
		/// <summary>
		/// As the first member, HistoricalShares is default(CompositeWeightingOptions) and also
		/// CompositeOptions.WeightingDefault.
		/// </summary>
		[Description("HISTORICAL")]
		[DisplayDescription("HistoricalShares", typeof(GeneralResources))]
		[FqlExpression("5")]
		HistoricalShares,
		[Description("CURRENT")]
		[DisplayDescription("CurrentShares", typeof(GeneralResources))]
		[FqlExpression("4")]
		CurrentShares,
		[Description("EQUAL")]
		[DisplayDescription("Equal", typeof(GeneralResources))]
		[FqlExpression("1")]
		Equal,
		[Description("LOG")]
		[DisplayDescription("Log", typeof(GeneralResources))]
		[FqlExpression("2")]
		Log
	}

	/// <summary>
	/// Defaults are named here rather than left to default(T). Both are currently the first member
	/// of their enum, value 0.
	/// </summary>
	public static class CompositeOptions
	{
		public static readonly CompositeWeightingOptions WeightingDefault =
			CompositeWeightingOptions.HistoricalShares;
		/// <summary>
		/// ExDate, as the CompositeReturnsOptions remarks state. Its FqlExpression, like PayDate's,
		/// includes single quotes, unlike the bare numeric weighting codes.
		/// </summary>
		public static readonly CompositeReturnsOptions ReturnsDefault =
			CompositeReturnsOptions.ExDate;
	}

	/// <summary>
	/// Represents methods that could be used to determine the ex-date or payment
	/// date in relation to which dividends are calculated for the composite.
	/// </summary>
	/// <remarks>Ex-date is the default.</remarks>
	public enum CompositeReturnsOptions
	{
		/// <summary>
		/// If 'Dividends' are selected, represents the ex-dividend date for the
		/// security.
		/// </summary>
		/// <remarks>
		/// The term ex-dividend or ex-div are used to indicate that the buyer of a
		/// stock is not entitled to the current dividend payment. This date, which
		/// precedes the Record Date, determines who will receive the dividend. The
		/// stock seller will receive the dividend. If you buy the stock on or after
		/// this date, you will not receive the dividend.
		/// </remarks>
		[Description("EXDATE")]
		[DisplayDescription("ExDate", typeof(GeneralResources))]
		[FqlExpression("'RETURN_CUSTOM'")]
		ExDate,
		/// <summary>
		/// If 'Dividends' are selected, represents the Dividend pay date for the
		/// security. 
		/// </summary>
		/// <remarks>
		/// The Dividend pay date is when the check is in the mail.  On this date,
		/// dividends paid to stockholders of record (investors who own the stock on
		/// the particular day the dividend was declared payable) are the taxable
		/// dollar amount for stockholders.  Once the dividends have been paid out to
		/// all eligible stockholders, the declared dividend is no longer considered
		/// a liability of the company.
		/// </remarks>
		[Description("PAYDATE")]
		[DisplayDescription("PayDate", typeof(GeneralResources))]
		[FqlExpression("'PAYDATE_CUSTOM'")]
		PayDate
	}

	/// <summary>
	/// Object-oriented version of com.belrevo.fds.interops defintion for OLE Chart commands. Please do not change Values!!!
	/// </summary>
	public enum ChartlistMode
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		EDIT_MODE = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		VIEW_MODE = 1
	};

	/// <summary>
	/// Ole object wrapper for FDSChart SIZE modes
	/// </summary>
	public enum ChartlistSize
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		EXPANDED_MODE = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		COLLAPSED_MODE = 1
	};

	/// <summary>
	/// Ole object wrapper for FDSChart EDIT_MODE modes
	/// </summary>
	public enum ChartlistEditMode
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		PREVIEW_MODE = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		GRID_ONLY_MODE = 1
	};

	/// <summary>
	/// Ole object wrapper for FDSChart CHART types
	/// </summary>
	public enum ChartType
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Unknown")]
		[FeatureUnavailable]
		UNKNOWN = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Historical")]
		HISTORICAL = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Intraday")]
		[FeatureUnavailable]
		LEGACY_INTRADAY = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Price")]
		PRICE = 3,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Spread")]
		SPREAD = 4,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Valuation")]
		VALUATION = 5,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Yield_Curve")]
		YIELD_CURVE = 6,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Economic_Analysis")]
		ECONOMIC_ANALYSIS = 7,
		/// <summary>
		/// Chart types the chart model names that this application does not create.
		/// </summary>
		[Description("Base_Chart")]
		[FeatureUnavailable]
		BaseChart = 8,
		[Description("Estimates")]
		[FeatureUnavailable]
		Estimates = 9,
		[Description("Consensus")]
		[FeatureUnavailable]
		Consensus = 10,
		[Description("Eps")]
		[FeatureUnavailable]
		Eps = 11,
		[Description("Aps_Implied_Valuation")]
		[FeatureUnavailable]
		ApsImpliedValuation = 12,
		[Description("Rebased")]
		[FeatureUnavailable]
		Rebased = 13,
		[Description("Pie_Chart")]
		[FeatureUnavailable]
		PieChart = 14,
		[Description("Financial_Chart")]
		[FeatureUnavailable]
		FinancialChart = 15
	};

	/// <summary>
	/// Ole object wrapper for FDSChartUnicode DATA types
	/// </summary>
	[JsonConverter(typeof(EnumTypeDescriptionJsonConverter<DataType>))]
	public enum DataType
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("NONE")]
		[FdsChartAddFlag(AddFlags.ADD_NO_FLAGS)]
		None = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("DATE")]
		[FdsChartAddFlag(AddFlags.ADD_DATE_DATA)]
		Date = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("DATETIME")]
		[FdsChartAddFlag(AddFlags.ADD_TIME_DATA)]
		DateTime = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("INT")]
		[FdsChartAddFlag(AddFlags.ADD_INT_DATA)]
		Int = 3,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("FLOAT")]
		[FdsChartAddFlag(AddFlags.ADD_FLOAT_DATA)]
		Float = 4,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("STRING")]
		[FdsChartAddFlag(AddFlags.ADD_STRING_DATA)]
		String = 5,
		/// <summary>
		/// A value named by the members of an enum, kept as its text.
		/// </summary>
		[Description("ENUM")]
		[FdsChartAddFlag(AddFlags.ADD_STRING_DATA)]
		Enum = 6
	};

	/// <summary>
	/// Ole object wrapper for FDSChart DataMode modes
	/// </summary>
	public enum DataMode
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Absolute")]
		ABS_MODE = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Indexed")]
		IND_MODE = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Relative")]
		REL_MODE = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Hidden")]
		HID_MODE = 3,
		/// <summary>
		/// Modes the chart model names that no plot or series is put in.
		/// </summary>
		[Description("None")]
		None = 4,
		[Description("Iter")]
		Iter = 5,
		[Description("Auto")]
		Auto = 6,
		[Description("Edit")]
		Edit = 7,
		[Description("TimeDates")]
		DM_TIMEDATES = 8
	};

	/// <summary>
	/// Ole object wrapper for FDSChart Correlation modes
	/// </summary>
	public enum CorrelationModeType
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Automatic")]
		Automatic = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("First 2 IDs")]
		First2IDs = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("First 2 Series")]
		First2Series = 2
	};

	/// <summary>
	/// Ole object wrapper for FDSChart RunStatus modes
	/// </summary>
	public enum FormatterStatus
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		OPENED = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		CLOSED = 1
	};

	/// <summary>
	/// Ole object wrapper for FDSChart ChartClipboardFormat modes
	/// </summary>
	public enum ChartClipboardFormat
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		Bitmap = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		Metafile = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		EnhancedMetafile = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		Csv = 3,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		ActiveChart = 4
	};

	/// <summary>
	/// Ole object wrapper for FDSChart DistributionMethods modes
	/// </summary>
	public enum DistributionMethods
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("None", typeof(GeneralResources))]
		[Description("NONE")]
		None = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Even", typeof(GeneralResources))]
		[Description("EVEN")]
		Even = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Step", typeof(GeneralResources))]
		[Description("STEP")]
		Step = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Linear", typeof(GeneralResources))]
		[Description("LINEAR")]
		Linear = 3
	};

	/// <summary>
	/// Ole object wrapper for FDSChart ConversionMethods modes
	/// </summary>
	public enum ConversionMethods
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("None", typeof(GeneralResources))]
		[Description("NONE")]
		None = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Average", typeof(GeneralResources))]
		[Description("AVERAGE")]
		Average = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("AverageExclude", typeof(GeneralResources))]
		[Description("AVERAGENP")]
		AverageExclude = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Max", typeof(GeneralResources))]
		[Description("MAXNP")]
		Max = 3,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Min", typeof(GeneralResources))]
		[Description("MINNP")]
		Min = 4,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("StockBegin", typeof(GeneralResources))]
		[Description("STOCKBEGIN")]
		StockBegin = 5,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("STOCKBEGINNP")]
		[DisplayDescription("StockBeginExclude", typeof(GeneralResources))]
		StockBeginExclude = 6,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("STOCKEND")]
		[DisplayDescription("StockEnd", typeof(GeneralResources))]
		StockEnd = 7,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("STOCKENDNP")]
		[DisplayDescription("StockEndExclude", typeof(GeneralResources))]
		StockEndExclude = 8,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("Sum", typeof(GeneralResources))]
		[Description("SUM")]
		Sum = 9,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[DisplayDescription("SumExclude", typeof(GeneralResources))]
		[Description("SUMNP")]
		SumExclude = 10
	};

	/// <summary>
	/// Ole object wrapper for FDSChart EndOfLineLabelsType modes
	/// </summary>
	[JsonConverter(typeof(EnumTypeDescriptionJsonConverter<EndOfLineLabelsType>))]
	public enum EndOfLineLabelsType
	{
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("None")]
		[Description("None")]
		[DisplayDescription("None", typeof(GeneralResources))]
		None = 0,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("LatestValue")]
		[DisplayDescription("LatestValue", typeof(GeneralResources))]
		[Description("Latest Value")]
		LatestValue = 1,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[Description("Latest Value (On Axis)")]
		[XMLName("LatestValueOnAxis")]
		[DisplayDescription("LatestValueOnAxis", typeof(GeneralResources))]
		LatestValueOnAxis = 2,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("Identifier")]
		[Description("Identifier")]
		[DisplayDescription("Identifier", typeof(GeneralResources))]
		Identifier = 3,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("Custom")]
		[Description("Custom")]
		[DisplayDescription("Custom", typeof(GeneralResources))]
		Custom = 4,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("Use Chart Labels")]
		[Description("Use Chart Labels")]
		[DisplayDescription("UseChartLabels", typeof(GeneralResources))]
		UseChartLabels = 5,
		/// <summary>
		/// Name changed from OLE to more meaningful text
		/// </summary>
		[XMLName("Yield Curve Date")]
		[Description("Yield Curve Date")]
		[DisplayDescription("YieldCurveDate", typeof(GeneralResources))]
		YieldCurveDate = 6
	};

	/// <summary>
	/// Command Ids;
	/// </summary>
	public enum CommandIds
	{
		/// <summary>
		/// Intraday update Command
		/// </summary>
		INTRADAY_UPDATE = 0x16f4,

		/// <summary>
		/// Command to open the calendar
		/// </summary>
		ID_CALENDAR_COMMAND = 0x16f5,

		/// <summary>
		/// Command used in Chart Mode to show data on the screen
		/// </summary>
		HIDE_DATAVIEW_COMMAND = 0x16f6,

		/// <summary>
		/// Command ids run contiguously from 0x16f4 (5876) to 0x16fe (5886), and this one is 0x16f7
		/// (5879). No two members share a value.
		/// </summary>
		DOWNLOAD_COMMAND = 0x16f7,

		/// <summary>
		/// Command pass to show Print Dialog(COM Version)
		/// </summary>
		PRINT_COMMAND = 0x16f8,

		/// <summary>
		/// Command passed to open the OneChart Settings Dialog
		/// </summary>
		ID_SETTINGS_DIALOG = 0x16f9,

		/// <summary>
		/// Command passed to the formatter to toggle on/off the TopToolBar
		/// </summary>
		TOGGLE_TOP_TOOLBAR_COMMAND = 0x16fa,
		/// <summary>
		/// Command passed to the formatter to toggle on/off the BottomToolBar
		/// </summary>
		TOGGLE_BOT_TOOLBAR_COMMAND = 0x16fb,
		/// <summary>
		/// Command passed to formatter to toggle on/off the ChartList
		/// </summary>
		TOGGLE_CHART_LIST_COMMAND = 0x16fc,

		/// <summary>
		/// Command passed to the formatter to open the Styleset dialog
		/// </summary>
		STYLESET_COMMAND = 0x16fd,

		/// <summary>
		/// Test command
		/// </summary>
		TEST = 0x16fe
	};

	/// <summary>
	/// Crosshairs marker style.
	/// </summary>
	public enum CrosshairsMarkerStyle
	{
		/// <summary>
		/// Trackball
		/// </summary>
		TRACKBALL = 0,
		/// <summary>
		/// Mouse pointer.
		/// </summary>
		MOUSE_POINTER = 1
	};

	/// <summary>
	/// Only None and Latest have explicit values, and the rest count on from 1. So PreviousClose is
	/// 2, OneYearAgo 8, Absolute 21 and EconLastDate 23. Inserting a member in the middle shifts
	/// every number after it.
	/// </summary>
	[JsonConverter(typeof(EnumJsonConverter<ContextRelativeDateEnum>))]
	public enum ContextRelativeDateEnum
	{
		/// <summary>
		/// None has DateType.None and no FqlExpression.
		/// </summary>
		[Description("None")]
		[DisplayDescription("None", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.None)]
		None = 0,
		[Description("Latest")]
		[DisplayDescription("Latest", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[FqlExpression("NOW")]
		Latest = 1,
		/// <summary>
		/// Relative, but with no EquivalentPeriod, as with OneWeekAgo.
		/// </summary>
		[Description("Previous Close")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[DisplayDescription("PreviousClose", typeof(GeneralResources))]
		[FqlExpression("0")]
		PreviousClose,
		/// <summary>
		/// The three End of Last entries share one expression shape. The final letter (M, Q, Y)
		/// lines up with the Mtd, Qtd and Ytd period each is paired with.
		/// </summary>
		[Description("End of Last Month")]
		[DisplayDescription("EndOfLastMonth", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.Mtd)]
		[FqlExpression("0CM")]
		EndOfLastMonth,
		[Description("End of Last Quarter")]
		[DisplayDescription("EndOfLastQuarter", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.Qtd)]
		[FqlExpression("0CQ")]
		EndOfLastQuarter,
		[Description("End of Last Year")]
		[DisplayDescription("EndOfLastYear", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.Ytd)]
		[FqlExpression("0CY")]
		EndOfLastYear,
		/// <summary>
		/// This is the only relative offset written in the week form, "-1W". The month and year
		/// entries below use the slash form.
		/// </summary>
		[Description("One Week Ago")]
		[DisplayDescription("OneWeekAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[FqlExpression("-1W")]
		OneWeekAgo,
		/// <summary>
		/// In the slash form, the month entry puts its offset in the first field and the year
		/// entries put theirs in the third. One Month Ago is -1/0/0 and Twenty Years Ago is
		/// 0/0/-20.
		/// </summary>
		[Description("One Month Ago")]
		[DisplayDescription("OneMonthAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.OneMonth)]
		[FqlExpression("-1/0/0")]
		OneMonthAgo,
		[Description("One Year Ago")]
		[DisplayDescription("OneYearAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.OneYear)]
		[FqlExpression("0/0/-1")]
		OneYearAgo,
		[Description("Two Years Ago")]
		[DisplayDescription("TwoYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.TwoYear)]
		[FqlExpression("0/0/-2")]
		TwoYearsAgo,
		[Description("Three Years Ago")]
		[DisplayDescription("ThreeYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.ThreeYear)]
		[FqlExpression("0/0/-3")]
		ThreeYearsAgo,
		[Description("Four Years Ago")]
		[DisplayDescription("FourYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.FourYear)]
		[FqlExpression("0/0/-4")]
		FourYearsAgo,
		[Description("Five Years Ago")]
		[DisplayDescription("FiveYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.FiveYear)]
		[FqlExpression("0/0/-5")]
		FiveYearsAgo,
		[Description("Ten Years Ago")]
		[DisplayDescription("TenYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.TenYear)]
		[FqlExpression("0/0/-10")]
		TenYearsAgo,
		[Description("Fifteen Years Ago")]
		[DisplayDescription("FifteenYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.FifteenYear)]
		[FqlExpression("0/0/-15")]
		FifteenYearsAgo,
		[Description("Twenty Years Ago")]
		[DisplayDescription("TwentyYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.TwentyYear)]
		[FqlExpression("0/0/-20")]
		TwentyYearsAgo,
		[Description("Thirty Years Ago")]
		[DisplayDescription("ThirtyYearsAgo", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Relative)]
		[EquivalentPeriod(Period.ThirtyYear)]
		[FqlExpression("0/0/-30")]
		ThirtyYearsAgo,
		/// <summary>
		/// These two Contextual entries call their functions with no arguments, unlike the Econ
		/// entries below.
		/// </summary>
		[Description("First Trading Record")]
		[DisplayDescription("FirstTradingRecord", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		[FqlExpression("ICS_FIRST_TRADING_RECORD()")]
		FirstTradingRecord,
		[Description("Last Trading Record")]
		[DisplayDescription("LastTradingRecord", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		[FqlExpression("ICS_LAST_TRADING_RECORD()")]
		LastTradingRecord,
		/// <summary>
		/// ChartStartDate, ChartEndDate, Absolute and None have no FqlExpression attribute.
		/// </summary>
		[Description("Chart Start Date")]
		[DisplayDescription("ChartStartDate", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		ChartStartDate,
		[Description("Chart End Date")]
		[DisplayDescription("ChartEndDate", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		ChartEndDate,
		/// <summary>
		/// The member name is Absolute, while its Description is "Absolute Date". Its DateType is
		/// Absolute, which is value 0 of DateType.
		/// </summary>
		[Description("Absolute Date")]
		[DisplayDescription("AbsoluteDate", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Absolute)]
		Absolute,
		/// <summary>
		/// A template with two placeholders: {0} sits inside single quotes and {1} does not. Filled
		/// in with X and 5 it reads ICS_ECON_START_DATE('X', 5). EconLastDate has the same shape.
		/// </summary>
		[Description("Econ First Date")]
		[DisplayDescription("EconFirstDate", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		[FqlExpression("ICS_ECON_START_DATE('{0}', {1})")]
		EconFirstDate,
		[Description("Econ Last Date")]
		[DisplayDescription("EconLastDate", typeof(GeneralResources))]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		[FqlExpression("ICS_ECON_END_DATE('{0}', {1})")]
		EconLastDate,
		/// <summary>
		///   Today.
		/// </summary>
		[Description("Today")]
		[FqlExpression("T(1D)")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		Today,

		/// <summary>
		///   First Day of Last Week.
		/// </summary>
		[Description("First Day of Last Week")]
		[FqlExpression("T(0W)-1W")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		FirstDayOfLastWeek,

		/// <summary>
		///   Last Sunday.
		/// </summary>
		[Description("Last Sunday")]
		[FqlExpression("T(0W,SUN)-1W")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastSunday,
		
		/// <summary>
		///  Last Monday.
		/// </summary>
		[Description("Last Monday")]
		[FqlExpression("LASTM")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastMonday,

		/// <summary>
		///   Last Tuesday.
		/// </summary>
		[Description("Last Tuesday")]
		[FqlExpression("LASTT")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastTuesday,

		/// <summary>
		///   Last Wednesday.
		/// </summary>
		[Description("Last Wednesday")]
		[FqlExpression("LASTW")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastWednesday,

		/// <summary>
		///   Last Thursday.
		/// </summary>
		[Description("Last Thursday")]
		[FqlExpression("LASTH")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastThursday,

		/// <summary>
		///   Last Friday.
		/// </summary>
		[Description("Last Friday")]
		[FqlExpression("LASTF")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastFriday,

		/// <summary>
		///   Last Saturday.
		/// </summary>
		[Description("Last Saturday")]
		[FqlExpression("LASTN")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		LastSaturday,

		/// <summary>
		///   Yesterday.
		/// </summary>
		[Description("Yesterday")]
		[FqlExpression("T(1D)-1D")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		Yesterday,

		/// <summary>
		///   2 Days Ago.
		/// </summary>
		[Description("2 Days Ago")]
		[FqlExpression("T(1D)-2D")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		TwoDaysAgo,

		/// <summary>
		///   3 Days Ago.
		/// </summary>
		[Description("3 Days Ago")]
		[FqlExpression("T(1D)-3D")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		ThreeDaysAgo,

		/// <summary>
		///   Start of Week.
		/// </summary>
		[Description("Start of Week")]
		[FqlExpression("T(0W,MON)")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		StartOfWeek,

		/// <summary>
		///   Start of Month.
		/// </summary>
		[Description("Start of Month")]
		[FqlExpression("T(1M)-0D")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		StartOfCurrentMonth,

		/// <summary>
		///   Start of Quarter.
		/// </summary>
		[Description("Start of Quarter")]
		[FqlExpression("A(Q1=Q1,Q2=Q2,Q3=Q3,Q4=Q4,T(1Y)-0D,Q1,Q2,Q3,Q4)")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		StartOfCurrentQuarter,

		/// <summary>
		///   Start of Year.
		/// </summary>
		[Description("Start of Year")]
		[FqlExpression("T(1Y)-0D")]
		[DateType(BelreVo.Platform.Application.ICS.General.DateType.Contextual)]
		StartOfCurrentYear,

		/// <summary>
		///   Dates of other versions that the application's date lists leave out (080's start and
		///   end date, period toolbars and yield curves leave them out); no list here holds them.
		/// </summary>
		[Description("Specific Date")]
		SpecificDate,
		[Description("Specific Date from Year End")]
		SpecificDateFromYearEnd,
		[Description("Two Months Ago")]
		TwoMonthsAgo,
		[Description("Twenty Four Weeks Ago")]
		TwentyFourWeeksAgo,
		[Description("Forty Two Week High")]
		FortyTwoWeekHigh,
		[Description("Forty Two Week Low")]
		FortyTwoWeekLow,
		[Description("Fifty Two Day High")]
		FiftyTwoDayHigh,
		[Description("Fifty Two Day Low")]
		FiftyTwoDayLow,
		[Description("Use Bond Client Setting")]
		UseBondClientSetting,
	}

	/// <summary>
	/// None is 3, not 0, so default(DateType), as in an unset field, is Absolute.
	/// </summary>
	public enum DateType
	{
		Absolute = 0,
		Relative = 1,
		Contextual = 2,
		None = 3
	}

	/// <summary>
	/// These Description texts are the same strings ChartType uses for HISTORICAL and
	/// LEGACY_INTRADAY.
	/// </summary>
	[JsonConverter(typeof(EnumTypeDescriptionJsonConverter<FrequencyType>))]
	public enum FrequencyType
	{
		[Description("Intraday")]
		Intraday = 0,
		[Description("Historical")]
		Historical = 1
	}

	public static class CancelTypes
	{
		/// <summary>
		/// A const is copied at build time into each assembly that references it. A changed text
		/// reaches those assemblies only after they are rebuilt.
		/// </summary>
		public const string HorizontalZoom = "HORIZONTAL_ZOOM";
	}

	/// <summary>
	/// Values are explicit, and each Description matches its member name.
	/// </summary>
	public enum DataItemDefinitionType
	{
		[Description("DataItemDefinition")]
		DataItemDefinition = 0,
		[Description("CalculationDataItemDefinition")]
		CalculationDataItemDefinition = 1,
		[Description("CustomDataItemDefinition")]
		CustomDataItemDefinition = 2
	}

	/// <summary>
	/// Actions an SYVAREL message can request.
	/// </summary>
	public enum SyvarelAction
	{
		/// <summary>The Message does not have FDS_Action element or it is unknown</summary>
		Unknown,
		/// <summary>
		/// Open a chart or chartlist (that possibly references one or more das files).
		/// </summary>
		[Description("OPEN_CHART")]
		OpenChart,
		/// <summary>
		/// Replace the existing content with the new content specified in the SYVAREL
		/// message.
		/// </summary>
		[Description("NEW_CHART")]
		NewChart,
		/// <summary>
		/// Modify the identifiers in the active Chart or Chartlist.  This action can be
		/// used for a few different actions:<list type="bullet">
		/// <item><description><term>Chartlist - create a new set of charts</term></description></item>
		/// <item><description><term>Chart - Add a series to an existing chart</term></description></item>
		/// <item><description><term>Chart - Replace all the identifiers in a chart/add a new series to a chart</term></description></item>
		/// <item><description><term>And more...</term></description></item>
		/// </list>
		/// </summary>
		[Description("SET_IDENTIFIER")]
		SetIdentifiers,
		/// <summary>
		/// Copy the description, labels, annotations, etc from an existing chart and
		/// append the identifiers specified in the formatter.
		/// </summary>
		[Description("NEW_CHART_FROM")]
		NewChartFromBaseChart
	}


	/// <summary>
	/// Ole object wrapper for FDSChartUnicode FileType
	/// </summary>
	public enum FileType
	{
		/// <summary>
		/// Chart
		/// </summary>
		[Description("CHART")]
		[HtmlFileDialogFileSignature("ics_chart")]
		CHART = 0,
		/// <summary>
		/// Chartlist
		/// </summary>
		[Description("CHARTLIST")]
		[HtmlFileDialogFileSignature("ics_cl")]
		CHARTLIST = 1,
		/// <summary>
		/// OFDB
		/// </summary>
		[HtmlFileDialogFileSignature("ofdb")]
		[Description("OFDB")]
		OFDB = 2,
		/// <summary>
		/// Styleset
		/// </summary>
		[HtmlFileDialogFileSignature("xmlss")]
		[Description("STYLESET")]
		STYLESET = 3,
		/// <summary>
		/// ECON
		/// </summary>
		[HtmlFileDialogFileSignature("ccea")]
		[Description("ECON")]
		ECON = 4
	};
}

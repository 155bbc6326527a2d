/*
 * Catalogues the chart drawing tools and the two enums their attributes refer to. Each
 * DrawingTools member can carry attributes naming a chart-model property, a cursor, a
 * DataAssociationTypes flag set, a drawing data class, an AlvatecChartEventType, whether
 * non-unique x values are supported, and a resource key, but many members carry only some of
 * these. SerializableField appears on exactly the members that name a drawing data class. Unknown,
 * Pan and every member from LineBreak onward carry FeatureUnavailable. The AlvatecChartEventType
 * values Trend, Pick and PickPoint have the same names as events declared on IChartWrapper.
 */
using System;
using System.ComponentModel;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.General.Drawings
{
    /// <summary>
    /// This enum provides flags used to describe the drawing data types
    /// </summary>
    [Flags]
    public enum DataAssociationTypes
    {
        /// <summary>
        /// None is 0, so Enum.HasFlag(None) is true for any value; test for None with equality, not
        /// HasFlag.
        /// </summary>
        None,
        /// <summary>
        /// Ticker, Series and RefersToParentSeriesData are separate bits 1, 2 and 4, so each
        /// combination has its own value: Series | RefersToParentSeriesData = 6, and all three
        /// together = 7.
        /// </summary>
        Ticker = 1,
        /// <summary>
        /// Series is never used on its own; every series tool pairs it with Ticker,
        /// RefersToParentSeriesData or both.
        /// </summary>
        Series = 2,
        /// <summary>
        /// In DrawingTools, RefersToParentSeriesData only ever appears together with Series.
        /// </summary>
        RefersToParentSeriesData  = 4
    }

    /// <summary>
    /// Every member has an explicit number, so its integer stays the same whatever the declaration
    /// order; a new tool needs an unused number, the next free one being 41.
    /// </summary>
    public enum DrawingTools
    {
        /// <summary>
        /// This is the zero value, so default(DrawingTools) is Unknown; it is FeatureUnavailable
        /// and has no ModelProperty, cursor, data class or chart event.
        /// </summary>
        [FeatureUnavailable, Description("UNKNOWN"), SupportsNonUniqueXValues(false), DisplayDescription("Unknown", typeof(GeneralResources))]
        Unknown = 0,
        /// <summary>
        /// Crosshairs has a ModelProperty and PersistentAcrossCharts but no cursor, data
        /// association, data class, chart event or SerializableField.
        /// </summary>
        [Description("CROSSHAIRS"), ModelProperty("CrosshairsOn"), PersistentAcrossCharts, SupportsNonUniqueXValues(true), DisplayDescription("UseCrosshairs", typeof(GeneralResources))]
          Crosshairs = 1,
        /// <summary>
        /// Every Ticker-only tool uses the Trend event except VerticalReferenceLine,
        /// HorizontalReferenceLine and TextBox, which use PickPoint.
        /// </summary>
        [Description("TRENDLINES"), ModelProperty("TrendlineOn"), CursorName("CROSS"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("TrendlineData"), AlvatecChartEvent(AlvatecChartEventType.Trend ), SupportsNonUniqueXValues(false), DisplayDescription("Trendline", typeof(GeneralResources)), SerializableField]
        Trendlines = 2,

        /// <summary>
        /// Average, Median, StandardDeviation and RegressionLine share SeriesDrawingData, the Pick
        /// event and Series | RefersToParentSeriesData (6); of the four, only StandardDeviation has
        /// no TypeAlias.
        /// </summary>
        [TypeAlias("AVG"), Description("AVERAGE"), ModelProperty("AverageOn"), CursorName("DRAW_AVG"), DataAssociationTypesAttribute(DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData),DrawingDataClass("SeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(true), DisplayDescription("Average", typeof(GeneralResources)), SerializableField]
        Average = 3,
        [TypeAlias("MED"), Description("MEDIAN"), ModelProperty("MedianOn"), CursorName("DRAW_MEDIAN"), DataAssociationTypesAttribute(DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData),DrawingDataClass("SeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(true), DisplayDescription("Median", typeof(GeneralResources)), SerializableField]
        Median = 4,
        [Description("STDEV"), ModelProperty("StandardDeviationOn"), CursorName("DRAW_AVG_STD_DEV"), DataAssociationTypesAttribute(DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData), DrawingDataClass("SeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(true), DisplayDescription("AvgStandardDeviation", typeof(GeneralResources)), SerializableField]
        StandardDeviation = 5,

        /// <summary>
        /// The two reference lines share SinglePointTickerBasedDrawingData and the PickPoint event
        /// but differ in SupportsNonUniqueXValues: false here and true for the horizontal line.
        /// </summary>
        [Description("VREF"), ModelProperty("VerticalOn"), CursorName("DRAW_VERTICAL"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("SinglePointTickerBasedDrawingData"), AlvatecChartEvent(AlvatecChartEventType.PickPoint), SupportsNonUniqueXValues(false), DisplayDescription("VerticalReferenceLine", typeof(GeneralResources)), SerializableField]
        VerticalReferenceLine = 6,
        /// <summary>
        /// HorizontalReferenceLine is the only Ticker-only tool with
        /// SupportsNonUniqueXValues(true).
        /// </summary>
        [Description("HREF"), ModelProperty("HorizontalOn"), CursorName("DRAW_HORIZONTAL"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("SinglePointTickerBasedDrawingData"), AlvatecChartEvent(AlvatecChartEventType.PickPoint), SupportsNonUniqueXValues(true), DisplayDescription("HorizontalReferenceLine", typeof(GeneralResources)), SerializableField]
        HorizontalReferenceLine = 7,
        /// <summary>
        /// The member name, the Description REGRESSION and the TypeAlias LINREG are three different
        /// strings here.
        /// </summary>
        [TypeAlias("LINREG"), Description("REGRESSION"), ModelProperty("RegressionOn"), CursorName("DRAW_REGRESSION"), DataAssociationTypesAttribute(DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData),DrawingDataClass("SeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(true), DisplayDescription("LinearRegression", typeof(GeneralResources)), SerializableField]
        RegressionLine = 8,

        /// <summary>
        /// Circle and Rectangle are the only members marked DrawAsRect(true).
        /// </summary>
        [Description("CIRCLE"), ModelProperty("CircleOn"), CursorName("DRAW_CIRCLE"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker), DrawingDataClass("CircleData"), DrawAsRect(true), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("Circle", typeof(GeneralResources)), SerializableField]
        Circle = 9,
        [Description("RECTANGLE"), ModelProperty("RectangleOn"), CursorName("DRAW_RECTANGLE"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker), DrawingDataClass("RectangleData"), DrawAsRect(true), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("Rectangle", typeof(GeneralResources)), SerializableField]
        Rectangle = 10,
        /// <summary>
        /// TextBox and SeriesTextBox use the same DRAW_TEXTBOX cursor name but differ in data
        /// class, association and event.
        /// </summary>
        [Description("TEXTBOX"), ModelProperty("TextBoxOn"), CursorName("DRAW_TEXTBOX"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("TextBoxData"), AlvatecChartEvent(AlvatecChartEventType.PickPoint), SupportsNonUniqueXValues(false), DisplayDescription("TextBox", typeof(GeneralResources)), SerializableField]
        TextBox = 11,
        [Description("ARROW"), ModelProperty("ArrowOn"), CursorName("DRAW_ARROW"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("ArrowData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("Arrow", typeof(GeneralResources)), SerializableField]
        Arrow = 12,
        /// <summary>
        /// Series | Ticker gives 3, making this the only series-associated tool without
        /// RefersToParentSeriesData.
        /// </summary>
        [TypeAlias("SERIESTEXT"), Description("SERIESTEXTBOX"), ModelProperty("SeriesTextBoxOn"), CursorName("DRAW_TEXTBOX"), DataAssociationTypesAttribute(DataAssociationTypes.Series | DataAssociationTypes.Ticker ),DrawingDataClass("SeriesTextBoxDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(false), DisplayDescription("SeriesTextBox", typeof(GeneralResources)), SerializableField]
        SeriesTextBox = 13,

        /// <summary>
        /// Zoom and Pan, like Crosshairs, have a ModelProperty but no cursor, data class or chart
        /// event; of the two, only Pan is FeatureUnavailable.
        /// </summary>
        [Description("ZOOM"), ModelProperty("ZoomOn"), SupportsNonUniqueXValues(true), DisplayDescription("Zoom", typeof(GeneralResources))]
        Zoom = 14,
        [Description("PAN"), ModelProperty("PanOn"), FeatureUnavailable, SupportsNonUniqueXValues(false), DisplayDescription("Pan", typeof(GeneralResources))]
        Pan = 15,

        /// <summary>
        /// The four Fibonacci tools, GannFan and PriceChangeTool follow the Trendlines pattern: a
        /// Ticker association, the Trend event and a data class of their own.
        /// </summary>
        [Description("FIBRET"), ModelProperty("FibRetOn"), CursorName("DRAW_FIB_RETRACEMENTS"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("FibonacciRetracementsData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("FibonacciRetracement", typeof(GeneralResources)), SerializableField]
        FibonacciRetracements = 16,
        [Description("FIBARC"), ModelProperty("FibArcOn"), CursorName("DRAW_FIB_ARC"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("FibonacciArcData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("FibonacciArc", typeof(GeneralResources)), SerializableField]
        FibonacciArc = 17,
        [Description("FIBFAN"), ModelProperty("FibFanOn"), CursorName("DRAW_FIB_FAN"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("FibonacciFanData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("FibonacciFan", typeof(GeneralResources)), SerializableField]
        FibonacciFan = 18,
        [Description("FIBTIME"), ModelProperty("FibTimeOn"), CursorName("DRAW_FIB_TIME"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("FibonacciTimeData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("FibonacciTimeZones", typeof(GeneralResources)), SerializableField]
        FibonacciTime = 19,
        [Description("GANNFAN"), ModelProperty("GannFanOn"), CursorName("DRAW_GANN_FAN"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("GannFanData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("GannFan", typeof(GeneralResources)), SerializableField]
        GannFan = 20,
        /// <summary>
        /// The DisplayDescription key ChangeOverRange does not follow either the member name or the
        /// Description.
        /// </summary>
        [Description("PRICECHANGETOOL"), ModelProperty("PriceChangeToolOn"), CursorName("DRAW_PRICE_CHANGE_TOOL"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker),DrawingDataClass("PriceChangeToolData"), AlvatecChartEvent(AlvatecChartEventType.Trend), SupportsNonUniqueXValues(false), DisplayDescription("ChangeOverRange", typeof(GeneralResources)), SerializableField]
        PriceChangeTool = 21,

        /// <summary>
        /// QuadrantLines and TironeLevels are the only members with all three association bits (7),
        /// and both use MovableSeriesDrawingData with the Pick event.
        /// </summary>
        [TypeAlias("QLINES"), Description("QUADRANTLINES"), ModelProperty("QuadrantLinesOn"), CursorName("DRAW_QUADRANT_LINES"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker | DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData),DrawingDataClass("MovableSeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(false), DisplayDescription("QuadrantLines", typeof(GeneralResources)), SerializableField]
        QuadrantLines =22,
        [TypeAlias("TLEVELS"), Description("TIRONELEVELS"), ModelProperty("TironeLevelsOn"), CursorName("DRAW_TIRONE_LEVELS"), DataAssociationTypesAttribute(DataAssociationTypes.Ticker | DataAssociationTypes.Series | DataAssociationTypes.RefersToParentSeriesData),DrawingDataClass("MovableSeriesDrawingData"), AlvatecChartEvent(AlvatecChartEventType.Pick), SupportsNonUniqueXValues(false), DisplayDescription("TironeLevels", typeof(GeneralResources)), SerializableField]
        TironeLevels =23,

        /// <summary>
        /// Tools the chart model names that this application does not offer.
        /// </summary>
        [Description("LINEBREAK"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        LineBreak = 24,
        /// <summary>
        /// Like LineBreak, each member from here to YieldCurveAnnotation carries only Description,
        /// FeatureUnavailable and SupportsNonUniqueXValues(false), with no DisplayDescription key.
        /// </summary>
        [Description("VOLATILITY"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        Volatility = 25,
        [Description("POLYNOMIALREGRESSION"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        PolynomialRegression = 26,
        [Description("MOVINGAVG"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        MovingAvg = 27,
        [Description("FIBONACCICLUSTERBANDVERTICAL"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        FibonacciClusterBandVertical = 28,
        [Description("FIBONACCICLUSTERBANDHORIZONTAL"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        FibonacciClusterBandHorizontal = 29,
        [Description("FIBONACCILINE"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        FibonacciLine = 30,
        [Description("REGION"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        Region = 31,
        [Description("RECTANGLETEXT"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        RectangleText = 32,
        [Description("FIBONACCIDAGGER"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        FibonacciDagger = 33,
        [Description("FIBONACCIFRAME"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        FibonacciFrame = 34,
        [Description("DRAWINGTOOLSDRAWSELECTTOOL"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        DrawingToolsDrawSelectTool = 35,
        [Description("CUMULATIVERETURNANCHOR"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        CumulativeReturnAnchor = 36,
        [Description("ANNOTATIONSELECTOR"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        AnnotationSelector = 37,
        // Tools that 080's drawing toolbox lists and that this engine has no drawing data for.
        [Description("MAXLINE"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        MaxLine = 38,
        [Description("MINLINE"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        MinLine = 39,
        [Description("YIELDCURVEANNOTATION"), FeatureUnavailable, SupportsNonUniqueXValues(false)]
        YieldCurveAnnotation = 40
    }

    /// <summary>
    /// This enum represents the kind of event that a given tool hooks up to. The menu manager then hooks up the event for the drawing whenever it's created based on this value. Should Drawings 
    /// want to they could simply revert this overall event to by adjusting the drawing commands to pass their own value.
    /// </summary>
    public enum AlvatecChartEventType
    {
        /// <summary>
        /// No DrawingTools member uses None; tools without an event, such as Crosshairs and Zoom,
        /// leave out the AlvatecChartEvent attribute instead.
        /// </summary>
        None = 0,
        /// <summary>
        /// Trend serves Trendlines, Circle, Rectangle, Arrow, the four Fibonacci tools, GannFan and
        /// PriceChangeTool.
        /// </summary>
        Trend = 1,
        /// <summary>
        /// Pick serves the series-based tools: Average, Median, StandardDeviation, RegressionLine,
        /// SeriesTextBox, QuadrantLines and TironeLevels.
        /// </summary>
        Pick = 2,
        /// <summary>
        /// PickPoint serves VerticalReferenceLine, HorizontalReferenceLine and TextBox.
        /// </summary>
        PickPoint = 3,
    }
}

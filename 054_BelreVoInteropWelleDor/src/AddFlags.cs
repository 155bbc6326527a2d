/*
 * Declares named integer constants for chart options such as data kinds, axis placement, drawing
 * styles, annotation behaviour, event masks and zoom modes. Every member has an explicit value, so
 * reordering members changes nothing, but renumbering one changes what any stored or exchanged
 * integer means. Some enums are plain codes where one value applies at a time. Others use powers
 * of two so members can be ORed together and tested with AND. A few members are aliases that share
 * another member's value and compare equal to it.
 */
namespace BelreVo.Interop.WelleDor
{
	/// <summary>
	/// actNone and ACTION_NO_FLAGS are both 0, so ToString on 0 may print either name. A switch
	/// cannot list both as cases, because the compiler rejects duplicate case labels.
	/// </summary>
	public enum ActionFlags
	{
		ACTION_NO_FLAGS = 0,
		actNone = ACTION_NO_FLAGS,
		/// <summary>The action runs in the control itself, not on the server.</summary>
		CLIENTSIDE = 1,
	}
	/// <summary>
	/// Values 1 to 10 are data-type codes, while ADDDATA_BOTH (0x100 = 256) and ADDDATA_AXIS2
	/// (0x200 = 512) lie above the low byte, so a code can be ORed with one of them. For example,
	/// ADD_FLOAT_DATA | ADDDATA_AXIS2 is 2 | 512 = 514, and 514 &amp; 0xFF gives back 2. The codes
	/// themselves are not bits, since 3 equals 1 | 2, so test them by equality after masking.
	/// Without a Flags attribute, ToString on 514 prints "514".
	/// </summary>
	public enum AddFlags
	{
		ADD_NO_FLAGS = 0,
		ADD_INT_DATA = 1,
		ADD_FLOAT_DATA = 2,
		ADD_DATE_DATA = 3,
		ADD_STRING_DATA = 4,
		ADD_SINGLE_DATA = 5,
		ADD_BYTE_DATA = 6,
		ADD_TIME_DATA = 7,
		ADD_DATETIME_DATA = 8,
		ADD_KML_DATA = 9,
		ADD_INTRADAY_DATA = 10,
		/// <summary>
		/// NONE is an alias of ADD_NO_FLAGS; both are 0.
		/// </summary>
		NONE = ADD_NO_FLAGS,
		/// <summary>Data added for both value axes, or for the second only.</summary>
		ADDDATA_BOTH = 0x100,
		ADDDATA_AXIS2 = 0x200,
	}
	/// <summary>
	/// The nine values run row by row over a three-by-three grid, so value / 3 gives the row and
	/// value % 3 the column. For example, ATTACH_MIDDLERIGHT = 5 gives row 5 / 3 = 1 (middle) and
	/// column 5 % 3 = 2 (right).
	/// </summary>
	public enum AttachPosition
	{
        ATTACH_TOPLEFT = 0,
        ATTACH_TOPCENTER = 1,
        ATTACH_TOPRIGHT = 2,
        ATTACH_MIDDLELEFT = 3,
        ATTACH_MIDDLECENTER = 4,
        ATTACH_MIDDLERIGHT = 5,
        ATTACH_BOTTOMLEFT = 6,
        ATTACH_BOTTOMCENTER = 7,
        ATTACH_BOTTOMRIGHT = 8
	}
	/// <summary>
	/// The positive members are single bits from 1 to 16, but AUTO_POSITION_PROGRESSIVE is -1,
	/// which has every bit set, so an AND test against any bit also matches it. Check for -1 by
	/// equality before testing bits. No member is 0, so default(AutoPositionMethod) names no
	/// member.
	/// </summary>
	public enum AutoPositionMethod
	{
		AUTO_POSITION_LINEAR = 1,
		AUTO_POSITION_FIBONACCI = 2,
		AUTO_POSITION_FAST = 4,
		AUTO_POSITION_QUADRANT = 8,
		AUTO_POSITION_SPRING = 16,
		AUTO_POSITION_PROGRESSIVE = -1,
	}
	/// <summary>
	/// XY_AXIS = 3 equals X_AXIS | Y_AXIS, but SIZE_AXIS = 5 and Y2_AXIS = 7 also contain bit 1, so
	/// these values cannot be decoded as bits and must be compared whole. Neither 0 nor 6 is
	/// defined.
	/// </summary>
	public enum AxisDescriptor
	{
		UNKNOWN_AXIS = -1,
		X_AXIS = 1,
		Y_AXIS = 2,
		XY_AXIS = 3,
		COLOR_AXIS_DESC = 4,
		SIZE_AXIS = 5,
		Y2_AXIS = 7
	}
	public enum AxisGridLineStyle
	{
		AXIS_ROUND_GRIDLINES = 0,
		AXIS_RECT_GRIDLINES = 1,
	}
	/// <summary>
	/// default(AxisLocation) is 0, which is AXIS_LEFT rather than AXIS_UNKNOWN (-1), so an unset
	/// field reads as left.
	/// </summary>
	public enum AxisLocation
	{
		AXIS_UNKNOWN = -1,
		AXIS_LEFT = 0,
		AXIS_RIGHT = 1,
		AXIS_TOP = 2,
		AXIS_BOTTOM = 3,
		AXIS_BOTH = 4,
		AXIS_MIDDLE = 5,
        AXIS_HIDDEN = 6,
	}
	/// <summary>
	/// These numbers differ from AxisLocation; for example, hidden is 4 here and 6 there. Casting
	/// one enum to the other through int therefore gives the wrong placement.
	/// </summary>
	public enum AxisPosition
	{
        FC_AXIS_NORMAL = 0,
        FC_AXIS_ALTERNATE = 1,
        FC_AXIS_BOTH = 2,
        FC_AXIS_MIDDLE = 3,
        FC_AXIS_HIDDEN = 4
	}
	/// <summary>
	/// Only some codes match AddFlags: STRING is 4, TIME 7, DATETIME 8 and INTRADAY 10 in both, but
	/// dates are 5 here and 3 there. Map between the two enums by name, not by casting.
	/// </summary>
	public enum AxisType
	{
		NONE_AXIS = 0,
		BIN_AXIS = 1,
		LONG_AXIS = 2,
		DOUBLE_AXIS = 3,
		STRING_AXIS = 4,
		DATE_AXIS = 5,
		COLOR_AXIS = 6,
		TIME_AXIS = 7,
		DATETIME_AXIS = 8,
		INDEX_AXIS = 9,
		INTRADAY_AXIS = 10,
	}
	public enum BoundingMode
	{
        PLOT_LEVEL = 0,
        CHART_LEVEL = 1
	}
	public enum BrushImageScaleMode
	{
		BRUSH_IMAGE_SCALE_NONE = 0,
		BRUSH_IMAGE_SCALE_ASPECT = 1,
		BRUSH_IMAGE_SCALE_FILL = 2,
		BRUSH_IMAGE_SCALE_HORIZONTAL = 3,
		BRUSH_IMAGE_SCALE_VERTICAL = 4,
		BRUSH_IMAGE_SCALE_FACTOR = 5,
	}
	public enum BrushImageTileMode
	{
		BRUSH_IMAGE_TILE_NONE = 0,
		BRUSH_IMAGE_TILE_VERTICAL = 1,
		BRUSH_IMAGE_TILE_HORIZONTAL = 2,
		BRUSH_IMAGE_TILE_FILL = 3,
	}
	public enum BrushStyle
	{
        FC_BRUSH_SOLID = 0,
        FC_BRUSH_NULL = 1,
        FC_BRUSH_HATCHED = 2,
        FC_BRUSH_PATTERN = 3,
        FC_BRUSH_STEPPED = 4
	}
	public enum CandlePositiveFillStyle
	{
		CANDLE_FILL_NONE = 0,
		CANDLE_FILL_WHITE = 1,
		CANDLE_FILL_BACKGROUND = 2,
		CANDLE_FILL_ATTRIBUTE = 3,
	}
	public enum CharacterEncoding
	{
		ENCODE_MBCS = 0,
		ENCODE_UNICODE = 1,
		ENCODE_UTF8 = 2,
	}
	/// <summary>
	/// NONE is an alias of CHILD_NO_FLAGS; both are 0.
	/// </summary>
	public enum ChildFlags
	{
		CHILD_NO_FLAGS = 0,
		NONE = CHILD_NO_FLAGS,
	}
	public enum ClearFlags
	{
		CLEAR_NO_FLAGS = 0,
	}
	/// <summary>
	/// Values start at 1, so default(ColorMode) is 0 and names no member.
	/// </summary>
	public enum ColorMode
	{
        FC_COLOR = 1,
        FC_BLACKANDWHITE = 2,
        FC_GRAYSCALE = 3,
	}
	/// <summary>
	/// Members from 1 to 512 occupy bits 0 to 9 and combine with OR; for example, FC_DATA_X |
	/// FC_DATA_Y is 6. FC_DATA_ALL is 65535 (0xFFFF), which also sets six undefined bits. A mask
	/// built from every member is 1023, so comparing it to FC_DATA_ALL with == fails. Test single
	/// bits with AND instead.
	/// </summary>
	public enum DataFlags
	{
		FC_DATA_NONE = 0,
		FC_DATA_VALUE = 1,
		FC_DATA_X = 2,
		FC_DATA_Y = 4,
		FC_DATA_Z = 8,
		FC_DATA_COLOR = 16,
		FC_DATA_SIZE = 32,
        FC_DATA_HIT = 64,
        FC_DATA_Y2 = 128,
        FC_DATA_Y3 = 256,
        FC_DATA_Y4 = 512,
        FC_DATA_ALL = 65535,
	}
	/// <summary>
	/// The two non-zero members are separate bits, so they can be ORed to 3.
	/// </summary>
	public enum DeleteFlags
	{
		DELETE_NO_FLAGS = 0,
		DELETE_WITH_CHILD_FLAG = 1,
		/// <summary>Deletes the object's captions with it.</summary>
		DELETE_CAPOBJ = 2,
	}
    /// <summary>
    /// Values 1, 8 and 10 are skipped, so Enum.IsDefined returns false for them. default(DrawStyle)
    /// is 0, which is FC_DRAW_LINE rather than FC_DRAW_NONE (-1).
    /// </summary>
    public enum DrawStyle
    {
        FC_DRAW_NONE = -1,
        FC_DRAW_LINE = 0,
        FC_DRAW_HLC = 2,
        FC_DRAW_MARKER = 3,
        FC_DRAW_RANGEBAR = 4,
        FC_DRAW_3DCOLUMNS = 5,
        FC_DRAW_COLUMNS = 6,
        FC_DRAW_THIN = 7,
        FC_DRAW_AREA = 9,
        FC_DRAW_3DBARS = 11,
        FC_DRAW_BARS = 12,
        FC_DRAW_THINBARS = 13,
        FC_DRAW_STEP = 14,
        FC_DRAW_JUMP = 15,
        FC_DRAW_VERTICAL = 16,
        FC_DRAW_HORIZONTAL = 17,
        FC_DRAW_AREASTEP = 18,
        FC_DRAW_PIE = 19,
        FC_DRAW_CSPLINE = 20,
        FC_DRAW_REGRESSION = 21,
        FC_DRAW_OHLC = 22,
        FC_DRAW_CANDLE = 23,
        FC_DRAW_STEPRANGE = 24,
        FC_DRAW_AREARANGE = 25,
        FC_DRAW_ERROR = 26,
        FC_DRAW_RECT = 27,
        FC_DRAW_VERTRECT = 28,
        FC_DRAW_HORZRECT = 29,
        FC_DRAW_POLYGON = 30,
        FC_DRAW_BUBBLE = 31,
        FC_DRAW_LINES = 32,
        FC_DRAW_PTSLOPE = 33,
        FC_DRAW_GROWTH = 34,
        FC_DRAW_GROWTH_SEG = 35,
        FC_DRAW_3DPIE = 36,
        FC_DRAW_HLCROSS = 37,
        FC_DRAW_TREEMAP = 38,
        FC_DRAW_RADAR = 39,
        FC_DRAW_POINTFIGURE = 40,
        FC_DRAW_KMLMAP = 41,
        FC_DRAW_FIBRETRACEMENTS = 42,
        FC_DRAW_FIBARC = 43,
        FC_DRAW_FIBFAN = 44,
        FC_DRAW_FIBTIMEZONES = 45,
        FC_DRAW_GANNFAN = 46,
        FC_DRAW_QUADRANTLINES = 47,
        FC_DRAW_RAFFREGRESSION = 48,
        FC_DRAW_TIRONELEVELS = 49,
        FC_DRAW_SPEED_RESISTANCE_LEVELS = 50,
        FC_DRAW_ZIGZAG = 51,
        FC_DRAW_HEIKIN_ASHI = 52,
        FC_DRAW_TRENDLINE = 53,
        FC_DRAW_PRICE_CHANGE = 54,
        FC_DRAW_ELLIPSE = 55,
        FC_DRAW_ARROW = 56,
        FC_DRAW_FIBPROJECTION = 57,
        FC_DRAW_RELATIVE_AREA = 58,
        FC_DRAW_TRENDLINE_CHANNEL = 59,
    }
    public enum EndLabelPosition
    {
        ENDLABEL_INSIDE = 0,
        ENDLABEL_OUTSIDE = 1,
        ENDLABEL_BETWEEN = 2,
    }
    public enum FCAnnotLineStyle
    {
        FC_ANNOT_DIAG = 0,
        FC_ANNOT_HORZ_FIRST = 1,
        FC_ANNOT_VERT_FIRST = 2,
        FC_ANNOT_QUADRANT_STEP = 3,
    }
    public enum FCAnnotationConnections
    {
        FC_ANNOT_4PT = 0,
        FC_ANNOT_8PT = 1,
        FC_ANNOT_CENTERPT = 2,
        FC_ANNOT_OUTSIDE_BOTTOM = 3,
    }
    /// <summary>
    /// DROP is 2 here but 4 in the reference-line, series and slider event enums. A mask cast from
    /// one of those enums to this one therefore reads the wrong bit.
    /// </summary>
    public enum FCAnnotationEventFlags
    {
        FC_ANNOTATIONEVENT_NONE = 0,
        FC_ANNOTATIONEVENT_PICK = 1,
        FC_ANNOTATIONEVENT_DROP = 2,
        FC_ANNOTATIONEVENT_TEXTCHANGED = 4,
        FC_ANNOTATIONEVENT_ALL = 65535,
    }
    public enum FCAnnotationMode
    {
        FC_ANNOT_MODE_DEFAULT = 0,
        FC_ANNOT_MODE_SERIES = 1,
        FC_ANNOT_MODE_VERT_REFLINE = 2,
        FC_ANNOT_MODE_HORZ_REFLINE = 3,
        FC_ANNOT_MODE_HL_REGION_RECT = 4,
        FC_ANNOT_MODE_HL_REGION_VERT_RECT = 5,
        FC_ANNOT_MODE_HL_REGION_HORZ_RECT = 6,
    }    
    public enum FCAnnotationStyle
    {
        FC_ANNOT_RECT = 0,
        FC_ANNOT_CIRCLE = 1,
        FC_ANNOT_ELLIPSE = 2,
        FC_ANNOT_MARKER = 3,
        FC_ANNOT_RECT_TLEFT = 4,
        FC_ANNOT_RECT_TRIGHT = 5,
        FC_ANNOT_RECT_TAG = 6,
        FC_ANNOT_RECT_CALLOUT = 7,
    }
    public enum FCAnnotationType
    {
        FC_ANNOT_TYPE_DEFAULT = 0,
        FC_ANNOT_TYPE_DIVIDEND = 1,
        FC_ANNOT_TYPE_SPLIT = 2,
        FC_ANNOT_TYPE_SEC = 3,
        FC_ANNOT_TYPE_EARNINGS = 4,
        FC_ANNOT_TYPE_DEALS_BUY = 5,
        FC_ANNOT_TYPE_DEALS_SELL = 6,
        FC_ANNOT_TYPE_IPO = 7,
        FC_ANNOT_TYPE_ITRADE_BUY = 8,
        FC_ANNOT_TYPE_ITRADE_SELL = 9,
        FC_ANNOT_TYPE_RECESSION = 10,
    }
    public enum FCAutoIncrementMode
    {
        FC_AUTOINCREMENT_NUMBER = 0,
        FC_AUTOINCREMENT_UPPERALPHA = 1,
        FC_AUTOINCREMENT_LOWERALPHA = 2,
    }
    public enum FCAxisIdentity
    {
        FC_AXIS_PRIMARY = 0,
        FC_AXIS_SECONDARY = 1,
    }
    public enum FCBinLabelMode
    {
        FC_BINLABEL_START = 0,
        FC_BINLABEL_END = 1,
    }
    /// <summary>
    /// Only bit 0 is defined, so any non-zero mask includes TITLECHANGED.
    /// </summary>
    public enum FCChartEventFlags
    {
        FC_CHARTEVENT_NONE = 0,
        FC_CHARTEVENT_TITLECHANGED = 1
    }
    public enum FCClearMode
    {
        FC_CLEAR_NONE = 0,
        FC_CLEAR_LOGO = 1,
        FC_CLEAR_CANVAS = 2
    }
    public enum FCColorMap
    {
        FC_CM_BW = 0,
        FC_CM_RAINBOW = 1,
        FC_CM_FAST = 2,
        FC_CM_CONTRAST = 3,
        FC_CM_CUSTOM = 4,
        FC_CM_GRADIENT = 5,
        FC_CM_AUTOLIGHTEN = 6
    }
    public enum FCCoordinateSystem
    {
        FC_COORD_WORLD = 0,
        FC_COORD_NORMALIZED = 1,
        FC_COORD_LOGICAL = 2,
        FC_COORD_SCREEN = 3,
    }
    public enum FCDirection
    {
        FC_DIRECTION_COLUMN = 0,
        FC_DIRECTION_ROW = 1,
    }
    public enum FCEndPosition
    {
        FC_END_NONE = 0,
        FC_END_TO = 1,
        FC_END_FROM = 2,
        FC_END_BOTH = 3,
    }
    public enum FCFontPrecision
    {
        FC_DEFAULT_PRECIS = 0,
        FC_STRING_PRECIS = 1,
        FC_CHARACTER_PRECIS = 2,
        FC_STROKE_PRECIS = 3,
        FC_TT_PRECIS = 4,
        FC_DEVICE_PRECIS = 5,
        FC_RASTER_PRECIS = 6,
        FC_TT_ONLY_PRECIS = 7,
        FC_OUTLINE_PRECIS = 8,
        FC_SCREEN_OUTLINE_PRECIS = 9
    }
    public enum FCGradientMode
    {
        FC_GRAD_NONE = 0,
        FC_GRAD_HALF = 1,
        FC_GRAD_FULL = 2
    }
    public enum FCPlacement
    {
        FC_PLACEMENT_POINT = 0,
        FC_PLACEMENT_INSIDE = 1,
        FC_PLACEMENT_OUTSIDE = 2,
        FC_PLACEMENT_MIDDLE = 3,
        FC_PLACEMENT_PLOT_EDGE = 4,
    }
    public enum FCPlotEventFlags
    {
        FC_PLOTEVENT_NONE = 0,
        FC_PLOTEVENT_TITLECHANGED = 1
    }
    public enum FCPolygonStyle
    {
        FC_PG_OPEN = 0,
        FC_PG_CLOSED = 1,
    }
    /// <summary>
    /// default(FCPosition) is 0, which is FC_POSITION_LEFT rather than FC_POSITION_DEFAULT (-1).
    /// </summary>
    public enum FCPosition
    {
        FC_POSITION_DEFAULT = -1,
        FC_POSITION_LEFT = 0,
        FC_POSITION_RIGHT = 1,
        FC_POSITION_CENTER = 2,
    }
    public enum FCReferenceLineEventFlags
    {
        FC_REFERENCELINEEVENT_NONE = 0,
        FC_REFERENCELINEEVENT_PICK = 1,
        FC_REFERENCELINEEVENT_DRAG = 2,
        FC_REFERENCELINEEVENT_DROP = 4,
        FC_REFERENCELINEEVENT_ALL = 65535,
    }
    public enum FCSampleMode
    {
        SAMPLE_NONE = 0,
        SAMPLE_FIXED = 1,
        SAMPLE_POWER2 = 2,
        SAMPLE_MINMAX = 3,
    }
    /// <summary>
    /// Bits 1, 2 and 4 match FCReferenceLineEventFlags and FCSliderEventFlags, and this enum adds
    /// ROTATE as bit 8.
    /// </summary>
    public enum FCSeriesEventFlags
    {
        FC_SERIESEVENT_NONE = 0,
        FC_SERIESEVENT_PICK = 1,
        FC_SERIESEVENT_DRAG = 2,
        FC_SERIESEVENT_DROP = 4,
        FC_SERIESEVENT_ROTATE = 8,
        FC_SERIESEVENT_ALL = 65535,
    }
    public enum FCSizingMode
    {
        FC_SIZE_DEFAULT = 0,
        FC_SIZE_CUSTOM_HINT = 1,
        FC_SIZE_CUSTOM_FORCE = 2,
    }
    public enum FCSliderAnchorMode
    {
        FC_SLIDERANCHOR_RELATIVE = 0,
        FC_SLIDERANCHOR_WORLD = 1
    }
    public enum FCSliderEventFlags
    {
        FC_SLIDEREVENT_NONE = 0,
        FC_SLIDEREVENT_PICK = 1,
        FC_SLIDEREVENT_DRAG = 2,
        FC_SLIDEREVENT_DROP = 4,
        FC_SLIDEREVENT_ALL = 65535
    }
    public enum FCSliderMode
    {
        FC_SLIDERMODE_SERIES = 0,
        FC_SLIDERMODE_FIELD = 1
    }
    /// <summary>
    /// Each ascending sort code is followed by its descending counterpart; for example, FC_SORT_X =
    /// 1 is followed by FC_SORT_DEC_X = 2.
    /// </summary>
    public enum FCSortMode
    {
        FC_SORT_NONE = 0,
        FC_SORT_X = 1,
        FC_SORT_DEC_X = 2,
        FC_SORT_Y = 3,
        FC_SORT_DEC_Y = 4,
    }
    public enum FCTicksStyle
    {
        FC_TICKS_INSIDE = 0,
        FC_TICKS_OUTSIDE = 1,
        FC_TICKS_CROSS = 2,
    }
    /// <summary>
    /// default(FCVPosition) is 0, which is FC_VPOSITION_BOTTOM rather than FC_VPOSITION_DEFAULT
    /// (-1).
    /// </summary>
    public enum FCVPosition
    {
        FC_VPOSITION_DEFAULT = -1,
        FC_VPOSITION_BOTTOM = 0,
        FC_VPOSITION_TOP = 1,
        FC_VPOSITION_CENTER = 2,
    }
    public enum FCValuePosition
    {
        FC_VALUE_NORMAL = 0,
        FC_VALUE_MIN = 1,
        FC_VALUE_MAX = 2,
        FC_VALUE_CENTER = 3,
    }
    public enum FCWeekType
    {
        FC_WEEKTYPE_5DAY = 0,
        FC_WEEKTYPE_7DAY = 1,
    }
    /// <summary>
    /// FC_ZOOM_XY = 3 equals FC_ZOOM_X | FC_ZOOM_Y, so mode &amp; FC_ZOOM_X is non-zero for both X
    /// and XY. That makes a bit test work for each axis separately.
    /// </summary>
    public enum FCZoomMode
    {
        FC_ZOOM_NONE = 0,
        FC_ZOOM_X = 1,
        FC_ZOOM_Y = 2,
        FC_ZOOM_XY = 3,
    }
}

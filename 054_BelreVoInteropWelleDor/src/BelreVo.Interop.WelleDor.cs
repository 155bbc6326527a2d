/*
 * Defines the enumerations for this namespace: interaction messages, interactivity and object-type
 * flags, marker, pen, label and zoom settings, and export and print options. Only a few enums set
 * explicit values. InteractivityMode, InteractivityObjectType and QuickLabelPosition use powers of
 * two that can be combined with bitwise OR. The other enums count up from their first member, so
 * their order fixes their numbers.
 */
using System.Windows.Forms;

namespace BelreVo.Interop.WelleDor
{
	/// <summary>
	/// Members take implicit values 0 to 16 in declaration order, so inserting or reordering a
	/// member shifts every number after it.
	/// </summary>
	public enum InteractionMessage
	{
		FC_LMBUTTONDOWN,
		FC_MOUSEMOVE,
		FC_LMBUTTONUP,
		FC_MOUSELEAVE,
		FC_KEYDOWN,
		FC_KEYUP,
		FC_STARTINTERACTION,
		FC_ENDINTERACTION,
		FC_SYSKEYUP,
		FC_SYSKEYDOWN,
		FC_STARTINTERACTION_LMBUTTON_DBLCLK,
		FC_STARTINTERACTION_RESIZE,
		FC_STARTINTERACTION_DRAG_SERIES,
		FC_STARTINTERACTION_DRAG_RL,
		FC_STARTINTERACTION_DRAG_ANNOTATION,
		FC_CANCELINTERACTION,
		FC_SINGLEINTERACTION,
	}

	public enum InteractivityMode
	{
		/// <summary>
		/// Each member is a single bit, so modes combine with OR; for example, SELECTABLE |
		/// DRAGGABLE is 0x3.
		/// </summary>
		INTERACTIVITY_NONE = 0x000000,
		INTERACTIVITY_SELECTABLE = 0x000001,
		INTERACTIVITY_DRAGGABLE = 0x000002,
		INTERACTIVITY_RESIZABLE = 0x000004,
		INTERACTIVITY_TEXTEDITABLE = 0x000008,
		/// <summary>
		/// -1 has every bit set in two's complement, so ALL contains every flag above and any
		/// combination of them.
		/// </summary>
		INTERACTIVITY_ALL = -1
	}

	public enum InteractivityObjectType
	{
		/// <summary>
		/// As with InteractivityMode, -1 sets all bits and so covers every object type listed, from
		/// SERIES (0x1) through LEGEND (0x80).
		/// </summary>
		INTERACTIVITY_OBJECT_ALL = -1,
		INTERACTIVITY_OBJECT_NONE = 0x000000,
		INTERACTIVITY_OBJECT_SERIES = 0x000001,
		INTERACTIVITY_OBJECT_LAYER = 0x000002,
		INTERACTIVITY_OBJECT_PLOT = 0x000004,
		INTERACTIVITY_OBJECT_AXIS = 0x000008,
		INTERACTIVITY_OBJECT_ROOT = 0x000010,
		INTERACTIVITY_OBJECT_HEADING = 0x000020,
		INTERACTIVITY_OBJECT_AXIS_TITLE = 0x000040,
		INTERACTIVITY_OBJECT_LEGEND = 0x000080,
	}

	public enum MarkerAutoPositionDirection
	{
		MARKER_AUTO_POSITION_POSITIVE,
		MARKER_AUTO_POSITION_NEGATIVE,
		MARKER_AUTO_POSITION_RANDOM
	}

	public enum MarkerAutoPositionMode
	{
		MARKER_AUTO_POSITION_ANNOTATION,
		MARKER_AUTO_POSITION_SERIES_X,
		MARKER_AUTO_POSITION_SERIES_Y
	}

	public enum MarkerStyle
	{
		/// <summary>
		/// Values are explicit, with NONE at -1 and the shapes numbered consecutively from 0 to 25.
		/// </summary>
		FC_MARKER_NONE = -1,
		FC_MARKER_DIAMOND = 0,
		FC_MARKER_CIRCLE = 1,
		FC_MARKER_SQUARE = 2,
		FC_MARKER_TRIANGLE = 3,
		FC_MARKER_DELTA = 4,
		FC_MARKER_CROSS = 5,
		FC_MARKER_BAR = 6,
		FC_MARKER_DASH = 7,
		FC_MARKER_PLUS = 8,
		FC_MARKER_MINUS = 9,
		FC_MARKER_DOT = 10,
		FC_MARKER_T = 11,
		FC_MARKER_X = 12,
		FC_MARKER_ARROW_UP = 13,
		FC_MARKER_ARROW_DOWN = 14,
		FC_MARKER_ARROW_LEFT = 15,
		FC_MARKER_ARROW_RIGHT = 16,
		FC_MARKER_SHIELD1 = 17,
		FC_MARKER_SHIELD2 = 18,
		FC_MARKER_SHIELD3 = 19,
		FC_MARKER_TEXT = 20,
		FC_MARKER_BREAK = 21,
		FC_MARKER_LIGHTNING = 22,
		FC_MARKER_LIGHTNING2 = 23,
		FC_MARKER_GUIDANCE_SHIELD = 24,
		FC_MARKER_LAST_VALUE = 25,
	}

	public enum ObjectType
	{
		/// <summary>
		/// FC_NULL is -1, so FC_FETCH takes 0, FC_DATA 1 and so on up to FC_AXIS_STYLE at 16.
		/// </summary>
		FC_NULL = -1,
		FC_FETCH,
		FC_DATA,
		FC_SERIES,
		FC_LAYER,
		FC_PLOT,
		FC_SCALE,
		FC_TEXT,
		FC_ROOT,
		FC_LEGEND,
		FC_ANNOTATION,
		FC_DATA_STYLE,
		FC_SERIES_STYLE,
		FC_LAYER_STYLE,
		FC_PLOT_STYLE,
		FC_HEADING,
		FC_AXIS,
		FC_AXIS_STYLE,
		/// <summary>
		/// These are aliases that share the values 1, 2 and 3. Converting such a value to text may
		/// yield either name.
		/// </summary>
		DATA = FC_DATA,
		SERIES = FC_SERIES,
		LAYER = FC_LAYER,
	}

	public enum OutlierStyle
	{
		TEAR,
		MARKER,
		EXTEND_OFF_PLOT
	}

	public enum PDFFontRenderMode
	{
		NATIVE_FONTS,
		DRAW_GLYPHS,
		NATIVE_FONTS_EMBED,
		NATIVE_FONTS_EMBED_BY_CHARSET
	}

	public enum PenStyle
	{
		FC_PEN_SOLID,
		FC_PEN_DASH,
		FC_PEN_DOT,
		FC_PEN_DASHDOT,
		FC_PEN_DASHDOTDOT,
		FC_PEN_NULL,
		FC_PEN_INSIDE
	}

	public enum PieExplosionMode
	{
		NO_EXPLOSION,
		ONE_EXPLOSION,
		MULTIPLE_EXPLOSION
	}

	public enum PostScriptFontEmbeddingLevel
	{
		NO_LINKING,
		CORE_14_LINKING,
		EXTENDED_35_LINKING,
		/// <summary>
		/// The first three members take 0 to 2 implicitly, while this one is fixed at 100, which
		/// leaves a gap in the values.
		/// </summary>
		LINK_ALL_FONTS			= 100,
	}

	public enum PostScriptPreviewType
	{
		NO_PREVIEW,
		METAFILE_PREVIEW,
		TIFF_PREVIEW
	}

	public enum PrintOrientation
	{
		PRINT_PORTRAIT = 1,		/* Taken from DEVMODE from Wingdi.h */
		/// <summary>
		/// Values start at 1, so default(PrintOrientation), which is 0, matches no member.
		/// </summary>
		PRINT_LANDSCAPE = 2,
	}

	public enum QuickLabelAlignment
	{
		QL_HORIZONTAL,
		QL_VERTICAL
	}

	public enum QuickLabelPosition
	{
		QL_LEFT		= 0x0001,
		QL_RIGHT	= 0x0002,
		/// <summary>
		/// 0x3 equals QL_LEFT | QL_RIGHT, so OR-ing the two single positions produces this member.
		/// </summary>
		QL_LEFTRIGHT	= 0x0003,
	}

	public enum QuickLabelPositionModifier
	{
		QLM_INSIDE,
		QLM_OUTSIDE,
		QLM_BEFORE_AXES,
		QLM_ON_AXIS
	}

	public enum QuickLabelVerticalPosition
	{
		DEFAULT,
		LEFTMOST,
		RIGHTMOST
	}

	public enum RadialPosition
	{
		RAD_POS_TOP,
		RAD_POS_BOTTOM,
		RAD_POS_LEFT,
		RAD_POS_RIGHT,
		RAD_POS_TOP_LEFT,
		RAD_POS_TOP_RIGHT,
		RAD_POS_BOTTOM_LEFT,
		RAD_POS_BOTTOM_RIGHT
	}

	public enum SeriesColorDirection
	{
		COLOR_FROM_LEFT,
		COLOR_FROM_RIGHT
	}

	public enum SetFlags
	{
		/// <summary>
		/// Values are consecutive, from 0 to 11, not separate bits. For example, SET_RESET_FLAG |
		/// SET_BATCH_FLAG is 2 | 3 = 3, which is just SET_BATCH_FLAG.
		/// </summary>
		SET_NO_FLAGS,
		SET_APP_FLAGS,
		SET_RESET_FLAG,
		SET_BATCH_FLAG,
		SET_APPBATCH_FLAG,
		SET_ROOT_FLAG,
		SET_ROOT_BATCH_FLAG,
		SET_RESET_ROOT_FLAG,
		SET_PROPERTY_FLAG,
		SET_PROP_BATCH_FLAG,
		SET_REMOVE_PROP_FLAG,
		SET_CLEAR_PROPERTIES_FLAG
	}

	public enum StepDirection
	{
		STEP_DEFAULT,
		STEP_VERT_HORIZ,
		STEP_HORIZ_VERT,
	}

	public enum TickMode
	{
		FC_TICKMODE_DEFAULT,
		FC_TICKMODE_HIGHLOW,
		FC_TICKMODE_ADJUSTED_HIGHLOW,
	}

	public enum TreemapCategoryLabelPosition
	{
		TREEMAP_CATEGORY_LABELS_NONE,
		TREEMAP_CATEGORY_LABELS_CENTER,
		TREEMAP_CATEGORY_LABELS_TOP
	}

	public enum VerticalEnd
	{
		/// <summary>
		/// VE_BOTH is 0, so it is the default for an unset field, and bottom and top sit at -1 and
		/// +1.
		/// </summary>
		VE_BOTTOM = -1,
		VE_BOTH = 0,
		VE_TOP = 1,
		VE_NONE = 2,
	}

	public enum XMLReadingMode
	{
		READ_XML_WITH_SAX,
		READ_XML_WITH_DOM
	}

	public enum ZoomOperation
	{
		FC_ZOOM_START,
		FC_ZOOM_UPDATE,
		FC_ZOOM_END,
		FC_ZOOM_CANCEL,
		FC_ZOOM_IN,
		FC_ZOOM_OUT,
		FC_ZOOM_SLIDER,
	}

	public enum ZoomSliderStickyMode
	{
		ZOOM_NOTSTICKY,
		ZOOM_FIXED_SIZE,
		ZOOM_EXPAND_WINDOW,
	}

	public enum ZoomStickyState
	{
		ZOOM_NOT_STUCK,
		ZOOM_RIGHT_EDGE_STUCK,
		ZOOM_LEFT_EDGE_STUCK,
		/// <summary>
		/// The implicit values run from 0 to 3. BOTH (3) numerically equals RIGHT (1) | LEFT (2).
		/// </summary>
		ZOOM_BOTH_EDGES_STUCK,
	}
}

/*
 * Wraps one PowerPoint interop shape so that each attribute is read from the COM object at most
 * once, through the static ShapeDefinition accessors, and is then served from fields. Each scalar
 * attribute goes through a TryGetX method that keeps a state byte (0 unread, 1 read and non-null,
 * 2 null or failed) next to a value field; the matching property drops the success flag and
 * returns the stored value. Sub-objects such as the table, text frame, fill or chart add a second
 * layer: a property builds a Cached* wrapper from the TryGet result once and keeps it, even when
 * it stays null. Tags and nested shapes are turned into lists on first access, and each nested
 * shape inherits this shape's parent context, with this shape as its parent shape.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using Microsoft.Office.Interop.PowerPoint;
using GlowFormat = Microsoft.Office.Core.GlowFormat;
using ReflectionFormat = Microsoft.Office.Core.ReflectionFormat;
using SoftEdgeFormat = Microsoft.Office.Core.SoftEdgeFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Lazy, caching wrapper around a PowerPoint <see cref="Shape"/> COM object.
    ///
    /// Each property value is memoized. Failures (<c>COMException</c>, plus any other
    /// exception the COM layer might raise) are recorded as a sentinel so we don't
    /// repeatedly retry a property the host doesn't expose.
    /// </summary>
    public sealed class CachedShape : ICachedShape
    {
        /// <summary>
        /// The underlying COM shape. Every ShapeDefinition call in this class receives it, and it
        /// is never reassigned after construction.
        /// </summary>
        private readonly Shape _element;
        /// <summary>
        /// Context references supplied by the creator; any of the four may be null. They are only
        /// stored and exposed, except that the Shapes property copies the slide, master and layout
        /// references into each nested shape.
        /// </summary>
        private readonly ICachedSlide _ctx_parentSlide;
        private readonly ICachedMaster _ctx_parentMaster;
        private readonly ICachedCustomLayout _ctx_parentCustomLayout;
        /// <summary>
        /// For wrappers built by the Shapes property this is the enclosing shape wrapper; otherwise
        /// it holds whatever the caller passed, null by default.
        /// </summary>
        private readonly ICachedShape _ctx_parentShape;

        /// <summary>
        /// Each _state_X byte records the read status of the matching _value_X: 0 means not read
        /// yet, 1 means the read returned a non-null value, 2 means it returned null or threw. Once
        /// a state leaves 0 it never goes back, so each attribute is fetched from COM at most once
        /// per instance.
        /// </summary>
        private byte _state_Id;
        /// <summary>
        /// Stays null until the first read. It also stays null after a failed read, because the
        /// assignment never completes when ShapeDefinition throws.
        /// </summary>
        private int? _value_Id;
        private byte _state_Name;
        private string _value_Name;
        /// <summary>
        /// Geometry values are nullable so that "not available" can be held apart from a real 0
        /// result.
        /// </summary>
        private byte _state_Height;
        private float? _value_Height;
        private byte _state_Width;
        private float? _value_Width;
        private byte _state_Top;
        private float? _value_Top;
        private byte _state_Left;
        private float? _value_Left;
        private byte _state_Rotation;
        private float? _value_Rotation;
        private byte _state_ZOrderPosition;
        private int? _value_ZOrderPosition;
        private byte _state_AlternativeText;
        private string _value_AlternativeText;
        /// <summary>
        /// Combined with its state byte, a bool? field separates true, false and unavailable, where
        /// unavailable is held as null.
        /// </summary>
        private byte _state_Visible;
        private bool? _value_Visible;
        private byte _state_HasTextFrame;
        private bool? _value_HasTextFrame;
        private byte _state_HasTable;
        private bool? _value_HasTable;
        private byte _state_HasChart;
        private bool? _value_HasChart;
        private byte _state_HorizontalFlip;
        private bool? _value_HorizontalFlip;
        private byte _state_VerticalFlip;
        private bool? _value_VerticalFlip;
        private byte _state_LockAspectRatio;
        private bool? _value_LockAspectRatio;
        private byte _state_Locked;
        private bool? _value_Locked;
        private byte _state_Type;
        private ShapeType? _value_Type;
        private byte _state_AutoShapeType;
        private AutoShapeType? _value_AutoShapeType;
        /// <summary>
        /// Sub-object attributes use four fields: the state byte and raw COM value as above, plus a
        /// flag recording that the wrapper property has run and the wrapper it produced, which is
        /// null when the raw value was unavailable.
        /// </summary>
        private byte _state_Table;
        private Table _value_Table;
        private bool _cacheBuilt_Table;
        private CachedTable _cache_Table;
        private byte _state_TextFrame;
        private TextFrame2 _value_TextFrame;
        private bool _cacheBuilt_TextFrame;
        private CachedTextFrame _cache_TextFrame;
        private byte _state_Fill;
        private FillFormat _value_Fill;
        private bool _cacheBuilt_Fill;
        private CachedFillFormat _cache_Fill;
        private byte _state_Border;
        private LineFormat _value_Border;
        private bool _cacheBuilt_Border;
        private CachedLineFormat _cache_Border;
        private byte _state_Shadow;
        private ShadowFormat _value_Shadow;
        private bool _cacheBuilt_Shadow;
        private CachedShadowFormat _cache_Shadow;
        private byte _state_Glow;
        private GlowFormat _value_Glow;
        private bool _cacheBuilt_Glow;
        private CachedGlowFormat _cache_Glow;
        private byte _state_Reflection;
        private ReflectionFormat _value_Reflection;
        private bool _cacheBuilt_Reflection;
        private CachedReflectionFormat _cache_Reflection;
        private byte _state_SoftEdge;
        private SoftEdgeFormat _value_SoftEdge;
        private bool _cacheBuilt_SoftEdge;
        private CachedSoftEdgeFormat _cache_SoftEdge;
        private byte _state_PlaceholderFormat;
        private PlaceholderFormat _value_PlaceholderFormat;
        private bool _cacheBuilt_PlaceholderFormat;
        private CachedPlaceholderFormat _cache_PlaceholderFormat;
        private byte _state_ConnectorFormat;
        private ConnectorFormat _value_ConnectorFormat;
        private bool _cacheBuilt_ConnectorFormat;
        private CachedConnectorFormat _cache_ConnectorFormat;
        private byte _state_Chart;
        private Chart _value_Chart;
        private bool _cacheBuilt_Chart;
        private CachedChart _cache_Chart;
        private byte _state_Callout;
        private CalloutFormat _value_Callout;
        private bool _cacheBuilt_Callout;
        private CachedCallout _cache_Callout;
        private byte _state_TextEffect;
        private TextEffectFormat _value_TextEffect;
        private bool _cacheBuilt_TextEffect;
        private CachedTextEffectFormat _cache_TextEffect;
        private byte _state_PictureFormat;
        private PictureFormat _value_PictureFormat;
        private bool _cacheBuilt_PictureFormat;
        private CachedPictureFormat _cache_PictureFormat;
        /// <summary>
        /// Set on the first access of Tags, before the COM read, so a failed or null read is not
        /// retried and the list then stays null.
        /// </summary>
        private bool _materialized_Tags;
        private IReadOnlyList<CachedTag> _cache_Tags;
        /// <summary>
        /// The same one-shot flag, for the nested Shapes list.
        /// </summary>
        private bool _materialized_Shapes;
        private IReadOnlyList<CachedShape> _cache_Shapes;

        /// <summary>
        /// Constructs the shape wrapper.
        /// </summary>
        public CachedShape(
            Shape element,
            ICachedSlide parentSlide = null,
            ICachedMaster parentMaster = null,
            ICachedCustomLayout parentCustomLayout = null,
            ICachedShape parentShape = null)
        {
            // Only stores references. No COM call happens here, so any failure surfaces lazily on
            // the first access of an attribute.
            _element = element;
            _ctx_parentSlide = parentSlide;
            _ctx_parentMaster = parentMaster;
            _ctx_parentCustomLayout = parentCustomLayout;
            _ctx_parentShape = parentShape;
        }

        /// <summary>The wrapped <see cref="Shape"/> COM object.</summary>
        public Shape Element { get { return _element; } }

        /// <summary>Optional parent slide context.</summary>
        public ICachedSlide ParentSlide { get { return _ctx_parentSlide; } }

        /// <summary>Optional parent master context.</summary>
        public ICachedMaster ParentMaster { get { return _ctx_parentMaster; } }

        /// <summary>Optional parent custom-layout context.</summary>
        public ICachedCustomLayout ParentCustomLayout { get { return _ctx_parentCustomLayout; } }

        /// <summary>Optional parent shape context.</summary>
        public ICachedShape ParentShape { get { return _ctx_parentShape; } }

        /// <inheritdoc />
        public bool TryGetId(out int? value)
        {
            // Only the first call does work: state 0 means this attribute has not been read. Later
            // calls go straight to returning the stored outcome, including an earlier failure.
            if (_state_Id == 0)
            {
                // The try covers only the COM read and the state update, so an exception still
                // moves the state to 2 and can never leave it at 0, which would cause a retry on
                // every call.
                try
                {
                    // The actual COM read is delegated to ShapeDefinition. Whatever it returns or
                    // throws decides the state below.
                    _value_Id = ShapeDefinition.Id(_element);
                    // A null result is treated like a failure (state 2), so TryGetId reports false
                    // both when the host returned nothing and when the call threw. Example: a
                    // returned 7 gives state 1 and true, while a returned null gives state 2 and
                    // false.
                    _state_Id = _value_Id == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Id = 2; }
                catch (Exception) { _state_Id = 2; }
            }
            // The out value is written on every call. On failure it is null: the field is
            // untouched when the read throws, and it holds null when the read returned null.
            value = _value_Id;
            // True only for state 1. Callers that must tell a missing value from a read one need
            // this flag, because the property returns the same null in both cases.
            return _state_Id == 1;
        }

        /// <inheritdoc />
        public int? Id { get { int? v; TryGetId(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetName(out string value)
        {
            // Same pattern as TryGetId. An empty name counts as success (state 1), since only null
            // maps to state 2.
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = ShapeDefinition.Name(_element);
                    _state_Name = _value_Name == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Name = 2; }
                catch (Exception) { _state_Name = 2; }
            }
            value = _value_Name;
            return _state_Name == 1;
        }

        /// <inheritdoc />
        public string Name { get { string v; TryGetName(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetHeight(out float? value)
        {
            // Height, Width, Top and Left each have their own state byte, so one failing read does
            // not stop the others from being attempted.
            if (_state_Height == 0)
            {
                try
                {
                    // The float from ShapeDefinition is stored unchanged; this wrapper does no
                    // unit conversion or rounding.
                    _value_Height = ShapeDefinition.Height(_element);
                    _state_Height = _value_Height == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Height = 2; }
                catch (Exception) { _state_Height = 2; }
            }
            value = _value_Height;
            return _state_Height == 1;
        }

        /// <inheritdoc />
        public float? Height { get { float? v; TryGetHeight(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetWidth(out float? value)
        {
            if (_state_Width == 0)
            {
                try
                {
                    // Width is cached independently of Height, and reading one never triggers a
                    // read of the other.
                    _value_Width = ShapeDefinition.Width(_element);
                    _state_Width = _value_Width == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Width = 2; }
                catch (Exception) { _state_Width = 2; }
            }
            value = _value_Width;
            return _state_Width == 1;
        }

        /// <inheritdoc />
        public float? Width { get { float? v; TryGetWidth(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetTop(out float? value)
        {
            if (_state_Top == 0)
            {
                try
                {
                    // A Top of 0 is a valid result and gives state 1, since only null maps to
                    // state 2.
                    _value_Top = ShapeDefinition.Top(_element);
                    _state_Top = _value_Top == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Top = 2; }
                catch (Exception) { _state_Top = 2; }
            }
            value = _value_Top;
            return _state_Top == 1;
        }

        /// <inheritdoc />
        public float? Top { get { float? v; TryGetTop(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetLeft(out float? value)
        {
            if (_state_Left == 0)
            {
                try
                {
                    // As with Top, a zero or negative Left is cached as a success; the wrapper
                    // does no range checking.
                    _value_Left = ShapeDefinition.Left(_element);
                    _state_Left = _value_Left == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Left = 2; }
                catch (Exception) { _state_Left = 2; }
            }
            value = _value_Left;
            return _state_Left == 1;
        }

        /// <inheritdoc />
        public float? Left { get { float? v; TryGetLeft(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetRotation(out float? value)
        {
            if (_state_Rotation == 0)
            {
                try
                {
                    // Rotation is passed through exactly as ShapeDefinition yields it, with no
                    // normalization into any angle range.
                    _value_Rotation = ShapeDefinition.Rotation(_element);
                    _state_Rotation = _value_Rotation == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Rotation = 2; }
                catch (Exception) { _state_Rotation = 2; }
            }
            value = _value_Rotation;
            return _state_Rotation == 1;
        }

        /// <inheritdoc />
        public float? Rotation { get { float? v; TryGetRotation(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetZOrderPosition(out int? value)
        {
            if (_state_ZOrderPosition == 0)
            {
                try
                {
                    // The z-order is a snapshot taken at the first read. If the shape is later
                    // reordered in the host, this wrapper keeps returning the earlier number,
                    // because state 1 blocks a re-read.
                    _value_ZOrderPosition = ShapeDefinition.ZOrderPosition(_element);
                    _state_ZOrderPosition = _value_ZOrderPosition == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ZOrderPosition = 2; }
                catch (Exception) { _state_ZOrderPosition = 2; }
            }
            value = _value_ZOrderPosition;
            return _state_ZOrderPosition == 1;
        }

        /// <inheritdoc />
        public int? ZOrderPosition { get { int? v; TryGetZOrderPosition(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetAlternativeText(out string value)
        {
            if (_state_AlternativeText == 0)
            {
                try
                {
                    // An empty string is a successful read here. Only null sets state 2, so a
                    // caller that gets true may still receive empty text.
                    _value_AlternativeText = ShapeDefinition.AlternativeText(_element);
                    _state_AlternativeText = _value_AlternativeText == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_AlternativeText = 2; }
                catch (Exception) { _state_AlternativeText = 2; }
            }
            value = _value_AlternativeText;
            return _state_AlternativeText == 1;
        }

        /// <inheritdoc />
        public string AlternativeText { get { string v; TryGetAlternativeText(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetVisible(out bool? value)
        {
            if (_state_Visible == 0)
            {
                try
                {
                    // A returned false is a success (state 1, TryGet true, value false). Only a
                    // null result or an exception gives state 2, so the property still separates
                    // false from unknown by returning false versus null.
                    _value_Visible = ShapeDefinition.Visible(_element);
                    _state_Visible = _value_Visible == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Visible = 2; }
                catch (Exception) { _state_Visible = 2; }
            }
            value = _value_Visible;
            return _state_Visible == 1;
        }

        /// <inheritdoc />
        public bool? Visible { get { bool? v; TryGetVisible(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetHasTextFrame(out bool? value)
        {
            if (_state_HasTextFrame == 0)
            {
                try
                {
                    // HasTextFrame is cached separately from TextFrame. The TextFrame property
                    // does not consult it and calls TryGetTextFrame directly.
                    _value_HasTextFrame = ShapeDefinition.HasTextFrame(_element);
                    _state_HasTextFrame = _value_HasTextFrame == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HasTextFrame = 2; }
                catch (Exception) { _state_HasTextFrame = 2; }
            }
            value = _value_HasTextFrame;
            return _state_HasTextFrame == 1;
        }

        /// <inheritdoc />
        public bool? HasTextFrame { get { bool? v; TryGetHasTextFrame(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetHasTable(out bool? value)
        {
            if (_state_HasTable == 0)
            {
                try
                {
                    // Independent of the Table property, which reads the table without checking
                    // this flag first.
                    _value_HasTable = ShapeDefinition.HasTable(_element);
                    _state_HasTable = _value_HasTable == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HasTable = 2; }
                catch (Exception) { _state_HasTable = 2; }
            }
            value = _value_HasTable;
            return _state_HasTable == 1;
        }

        /// <inheritdoc />
        public bool? HasTable { get { bool? v; TryGetHasTable(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetHasChart(out bool? value)
        {
            if (_state_HasChart == 0)
            {
                try
                {
                    // The Chart property reads through TryGetChart and does not check this flag
                    // first, so the two caches are filled by separate COM reads.
                    _value_HasChart = ShapeDefinition.HasChart(_element);
                    _state_HasChart = _value_HasChart == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HasChart = 2; }
                catch (Exception) { _state_HasChart = 2; }
            }
            value = _value_HasChart;
            return _state_HasChart == 1;
        }

        /// <inheritdoc />
        public bool? HasChart { get { bool? v; TryGetHasChart(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetHorizontalFlip(out bool? value)
        {
            if (_state_HorizontalFlip == 0)
            {
                try
                {
                    // Each flip and lock flag has its own state byte, so the order in which
                    // callers read HorizontalFlip, VerticalFlip, LockAspectRatio or Locked does
                    // not matter.
                    _value_HorizontalFlip = ShapeDefinition.HorizontalFlip(_element);
                    _state_HorizontalFlip = _value_HorizontalFlip == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HorizontalFlip = 2; }
                catch (Exception) { _state_HorizontalFlip = 2; }
            }
            value = _value_HorizontalFlip;
            return _state_HorizontalFlip == 1;
        }

        /// <inheritdoc />
        public bool? HorizontalFlip { get { bool? v; TryGetHorizontalFlip(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetVerticalFlip(out bool? value)
        {
            if (_state_VerticalFlip == 0)
            {
                try
                {
                    _value_VerticalFlip = ShapeDefinition.VerticalFlip(_element);
                    _state_VerticalFlip = _value_VerticalFlip == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_VerticalFlip = 2; }
                catch (Exception) { _state_VerticalFlip = 2; }
            }
            value = _value_VerticalFlip;
            return _state_VerticalFlip == 1;
        }

        /// <inheritdoc />
        public bool? VerticalFlip { get { bool? v; TryGetVerticalFlip(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetLockAspectRatio(out bool? value)
        {
            if (_state_LockAspectRatio == 0)
            {
                try
                {
                    _value_LockAspectRatio = ShapeDefinition.LockAspectRatio(_element);
                    _state_LockAspectRatio = _value_LockAspectRatio == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_LockAspectRatio = 2; }
                catch (Exception) { _state_LockAspectRatio = 2; }
            }
            value = _value_LockAspectRatio;
            return _state_LockAspectRatio == 1;
        }

        /// <inheritdoc />
        public bool? LockAspectRatio { get { bool? v; TryGetLockAspectRatio(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetLocked(out bool? value)
        {
            if (_state_Locked == 0)
            {
                try
                {
                    // Locked is handled like the other bool? flags: false is a success, and only
                    // null or an exception gives state 2.
                    _value_Locked = ShapeDefinition.Locked(_element);
                    _state_Locked = _value_Locked == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Locked = 2; }
                catch (Exception) { _state_Locked = 2; }
            }
            value = _value_Locked;
            return _state_Locked == 1;
        }

        /// <inheritdoc />
        public bool? Locked { get { bool? v; TryGetLocked(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetType(out ShapeType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    // The shape type is cached like the other scalars. The sub-object properties
                    // below never consult it, so whether a shape yields a table, chart or picture
                    // format is decided only by what ShapeDefinition returns or throws for that
                    // read.
                    _value_Type = ShapeDefinition.Type(_element);
                    _state_Type = _value_Type == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Type = 2; }
                catch (Exception) { _state_Type = 2; }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <inheritdoc />
        public ShapeType? Type { get { ShapeType? v; TryGetType(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetAutoShapeType(out AutoShapeType? value)
        {
            if (_state_AutoShapeType == 0)
            {
                try
                {
                    // Read independently of Type; this wrapper does not relate the two values.
                    _value_AutoShapeType = ShapeDefinition.AutoShapeType(_element);
                    _state_AutoShapeType = _value_AutoShapeType == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_AutoShapeType = 2; }
                catch (Exception) { _state_AutoShapeType = 2; }
            }
            value = _value_AutoShapeType;
            return _state_AutoShapeType == 1;
        }

        /// <inheritdoc />
        public AutoShapeType? AutoShapeType { get { AutoShapeType? v; TryGetAutoShapeType(out v); return v; } }

        /// <inheritdoc />
        public bool TryGetTable(out Table value)
        {
            if (_state_Table == 0)
            {
                try
                {
                    // Holds the raw interop Table, which the Table property below wraps. Because
                    // the raw value has its own cache, calling TryGetTable first and the property
                    // later costs one COM read in total.
                    _value_Table = ShapeDefinition.Table(_element);
                    _state_Table = _value_Table == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Table = 2; }
                catch (Exception) { _state_Table = 2; }
            }
            value = _value_Table;
            return _state_Table == 1;
        }

        /// <inheritdoc />
        public ICachedTable Table
        {
            get
            {
                // The built flag is set before TryGetTable runs, so the wrapper is constructed at
                // most once. When the table is unavailable, the property keeps returning null
                // without calling TryGetTable again.
                if (!_cacheBuilt_Table)
                {
                    _cacheBuilt_Table = true;
                    Table el;
                    // TryGetTable returns true only for a non-null value, so both conditions hold
                    // together. A null element leaves _cache_Table null.
                    if (TryGetTable(out el) && el != null)
                    {
                        // The table wrapper receives this shape as well as the COM table. Of the
                        // sub-object wrappers here, only Table, TextFrame and Chart are given the
                        // owning shape.
                        _cache_Table = new CachedTable(el, this);
                    }
                }
                // Null means the table could not be read. Callers must check for null rather than
                // expect an exception.
                return _cache_Table;
            }
        }

        /// <inheritdoc />
        public bool TryGetTextFrame(out TextFrame2 value)
        {
            if (_state_TextFrame == 0)
            {
                try
                {
                    // ShapeDefinition.TextFrame yields a TextFrame2 object, and that is the type
                    // cached here and handed to CachedTextFrame.
                    _value_TextFrame = ShapeDefinition.TextFrame(_element);
                    _state_TextFrame = _value_TextFrame == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_TextFrame = 2; }
                catch (Exception) { _state_TextFrame = 2; }
            }
            value = _value_TextFrame;
            return _state_TextFrame == 1;
        }

        /// <inheritdoc />
        public ICachedTextFrame TextFrame
        {
            get
            {
                if (!_cacheBuilt_TextFrame)
                {
                    // As with Table, the flag is set before the read, so a shape without a usable
                    // text frame returns null on every call after the first.
                    _cacheBuilt_TextFrame = true;
                    TextFrame2 el;
                    if (TryGetTextFrame(out el) && el != null)
                    {
                        // The text-frame wrapper is also given the owning shape, like Table and
                        // Chart.
                        _cache_TextFrame = new CachedTextFrame(el, this);
                    }
                }
                return _cache_TextFrame;
            }
        }

        /// <inheritdoc />
        public bool TryGetFill(out FillFormat value)
        {
            if (_state_Fill == 0)
            {
                try
                {
                    // Fill and the other format sub-objects below follow the Table pattern: the
                    // raw value is cached here and the wrapper is built by the property.
                    _value_Fill = ShapeDefinition.Fill(_element);
                    _state_Fill = _value_Fill == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Fill = 2; }
                catch (Exception) { _state_Fill = 2; }
            }
            value = _value_Fill;
            return _state_Fill == 1;
        }

        /// <inheritdoc />
        public ICachedFillFormat Fill
        {
            get
            {
                if (!_cacheBuilt_Fill)
                {
                    _cacheBuilt_Fill = true;
                    FillFormat el;
                    if (TryGetFill(out el) && el != null)
                    {
                        // Unlike Table, the fill wrapper is built from the COM object alone, with
                        // no reference to this shape.
                        _cache_Fill = new CachedFillFormat(el);
                    }
                }
                return _cache_Fill;
            }
        }

        /// <inheritdoc />
        public bool TryGetBorder(out LineFormat value)
        {
            if (_state_Border == 0)
            {
                try
                {
                    // The border is read as an interop LineFormat and exposed through the Border
                    // property as an ICachedLineFormat.
                    _value_Border = ShapeDefinition.Border(_element);
                    _state_Border = _value_Border == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Border = 2; }
                catch (Exception) { _state_Border = 2; }
            }
            value = _value_Border;
            return _state_Border == 1;
        }

        /// <inheritdoc />
        public ICachedLineFormat Border
        {
            get
            {
                if (!_cacheBuilt_Border)
                {
                    _cacheBuilt_Border = true;
                    LineFormat el;
                    if (TryGetBorder(out el) && el != null)
                    {
                        // Built without a reference to this shape, like Fill.
                        _cache_Border = new CachedLineFormat(el);
                    }
                }
                return _cache_Border;
            }
        }

        /// <inheritdoc />
        public bool TryGetShadow(out ShadowFormat value)
        {
            if (_state_Shadow == 0)
            {
                try
                {
                    // Read once like the others. A failure leaves the Shadow property returning
                    // null and does not affect the other format reads.
                    _value_Shadow = ShapeDefinition.Shadow(_element);
                    _state_Shadow = _value_Shadow == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Shadow = 2; }
                catch (Exception) { _state_Shadow = 2; }
            }
            value = _value_Shadow;
            return _state_Shadow == 1;
        }

        /// <inheritdoc />
        public ICachedShadowFormat Shadow
        {
            get
            {
                if (!_cacheBuilt_Shadow)
                {
                    _cacheBuilt_Shadow = true;
                    ShadowFormat el;
                    if (TryGetShadow(out el) && el != null)
                    {
                        _cache_Shadow = new CachedShadowFormat(el);
                    }
                }
                return _cache_Shadow;
            }
        }

        /// <inheritdoc />
        public bool TryGetGlow(out GlowFormat value)
        {
            if (_state_Glow == 0)
            {
                try
                {
                    // Glow, Reflection and SoftEdge use the Office core format types aliased at
                    // the top of the file, not the PowerPoint interop namespace.
                    _value_Glow = ShapeDefinition.Glow(_element);
                    _state_Glow = _value_Glow == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Glow = 2; }
                catch (Exception) { _state_Glow = 2; }
            }
            value = _value_Glow;
            return _state_Glow == 1;
        }

        /// <inheritdoc />
        public ICachedGlowFormat Glow
        {
            get
            {
                if (!_cacheBuilt_Glow)
                {
                    _cacheBuilt_Glow = true;
                    GlowFormat el;
                    if (TryGetGlow(out el) && el != null)
                    {
                        _cache_Glow = new CachedGlowFormat(el);
                    }
                }
                return _cache_Glow;
            }
        }

        /// <inheritdoc />
        public bool TryGetReflection(out ReflectionFormat value)
        {
            if (_state_Reflection == 0)
            {
                try
                {
                    // The reflection value uses the core ReflectionFormat alias and follows the
                    // same state handling as Glow.
                    _value_Reflection = ShapeDefinition.Reflection(_element);
                    _state_Reflection = _value_Reflection == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Reflection = 2; }
                catch (Exception) { _state_Reflection = 2; }
            }
            value = _value_Reflection;
            return _state_Reflection == 1;
        }

        /// <inheritdoc />
        public ICachedReflectionFormat Reflection
        {
            get
            {
                if (!_cacheBuilt_Reflection)
                {
                    _cacheBuilt_Reflection = true;
                    ReflectionFormat el;
                    if (TryGetReflection(out el) && el != null)
                    {
                        _cache_Reflection = new CachedReflectionFormat(el);
                    }
                }
                return _cache_Reflection;
            }
        }

        /// <inheritdoc />
        public bool TryGetSoftEdge(out SoftEdgeFormat value)
        {
            if (_state_SoftEdge == 0)
            {
                try
                {
                    // SoftEdge is the last of the three core-aliased formats and is cached the
                    // same way.
                    _value_SoftEdge = ShapeDefinition.SoftEdge(_element);
                    _state_SoftEdge = _value_SoftEdge == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_SoftEdge = 2; }
                catch (Exception) { _state_SoftEdge = 2; }
            }
            value = _value_SoftEdge;
            return _state_SoftEdge == 1;
        }

        /// <inheritdoc />
        public ICachedSoftEdgeFormat SoftEdge
        {
            get
            {
                if (!_cacheBuilt_SoftEdge)
                {
                    _cacheBuilt_SoftEdge = true;
                    SoftEdgeFormat el;
                    if (TryGetSoftEdge(out el) && el != null)
                    {
                        _cache_SoftEdge = new CachedSoftEdgeFormat(el);
                    }
                }
                return _cache_SoftEdge;
            }
        }

        /// <inheritdoc />
        public bool TryGetPlaceholderFormat(out PlaceholderFormat value)
        {
            if (_state_PlaceholderFormat == 0)
            {
                try
                {
                    // Whether the shape is a placeholder is not checked first. The outcome of this
                    // single read (a value, null or an exception) decides whether the
                    // PlaceholderFormat property yields a wrapper.
                    _value_PlaceholderFormat = ShapeDefinition.PlaceholderFormat(_element);
                    _state_PlaceholderFormat = _value_PlaceholderFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_PlaceholderFormat = 2; }
                catch (Exception) { _state_PlaceholderFormat = 2; }
            }
            value = _value_PlaceholderFormat;
            return _state_PlaceholderFormat == 1;
        }

        /// <inheritdoc />
        public ICachedPlaceholderFormat PlaceholderFormat
        {
            get
            {
                if (!_cacheBuilt_PlaceholderFormat)
                {
                    _cacheBuilt_PlaceholderFormat = true;
                    PlaceholderFormat el;
                    if (TryGetPlaceholderFormat(out el) && el != null)
                    {
                        _cache_PlaceholderFormat = new CachedPlaceholderFormat(el);
                    }
                }
                return _cache_PlaceholderFormat;
            }
        }

        /// <inheritdoc />
        public bool TryGetConnectorFormat(out ConnectorFormat value)
        {
            if (_state_ConnectorFormat == 0)
            {
                try
                {
                    // Attempted for every shape, with no prior type check; the state byte records
                    // the result so that the attempt is made only once.
                    _value_ConnectorFormat = ShapeDefinition.ConnectorFormat(_element);
                    _state_ConnectorFormat = _value_ConnectorFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_ConnectorFormat = 2; }
                catch (Exception) { _state_ConnectorFormat = 2; }
            }
            value = _value_ConnectorFormat;
            return _state_ConnectorFormat == 1;
        }

        /// <inheritdoc />
        public ICachedConnectorFormat ConnectorFormat
        {
            get
            {
                if (!_cacheBuilt_ConnectorFormat)
                {
                    _cacheBuilt_ConnectorFormat = true;
                    ConnectorFormat el;
                    if (TryGetConnectorFormat(out el) && el != null)
                    {
                        _cache_ConnectorFormat = new CachedConnectorFormat(el);
                    }
                }
                return _cache_ConnectorFormat;
            }
        }

        /// <inheritdoc />
        public bool TryGetChart(out Chart value)
        {
            if (_state_Chart == 0)
            {
                try
                {
                    // Read regardless of HasChart. The two values come from separate calls and are
                    // cached independently.
                    _value_Chart = ShapeDefinition.Chart(_element);
                    _state_Chart = _value_Chart == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Chart = 2; }
                catch (Exception) { _state_Chart = 2; }
            }
            value = _value_Chart;
            return _state_Chart == 1;
        }

        /// <inheritdoc />
        public ICachedChart Chart
        {
            get
            {
                if (!_cacheBuilt_Chart)
                {
                    _cacheBuilt_Chart = true;
                    Chart el;
                    if (TryGetChart(out el) && el != null)
                    {
                        // Like Table and TextFrame, the chart wrapper is handed this shape along
                        // with the COM chart.
                        _cache_Chart = new CachedChart(el, this);
                    }
                }
                return _cache_Chart;
            }
        }

        /// <inheritdoc />
        public bool TryGetCallout(out CalloutFormat value)
        {
            if (_state_Callout == 0)
            {
                try
                {
                    // The callout format is read once; a null result or a failure leaves the
                    // Callout property returning null.
                    _value_Callout = ShapeDefinition.Callout(_element);
                    _state_Callout = _value_Callout == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Callout = 2; }
                catch (Exception) { _state_Callout = 2; }
            }
            value = _value_Callout;
            return _state_Callout == 1;
        }

        /// <inheritdoc />
        public ICachedCallout Callout
        {
            get
            {
                if (!_cacheBuilt_Callout)
                {
                    _cacheBuilt_Callout = true;
                    CalloutFormat el;
                    if (TryGetCallout(out el) && el != null)
                    {
                        _cache_Callout = new CachedCallout(el);
                    }
                }
                return _cache_Callout;
            }
        }

        /// <inheritdoc />
        public bool TryGetTextEffect(out TextEffectFormat value)
        {
            if (_state_TextEffect == 0)
            {
                try
                {
                    // Same handling as the other sub-objects: the raw TextEffectFormat is cached
                    // here, and the wrapper is built once by the property.
                    _value_TextEffect = ShapeDefinition.TextEffect(_element);
                    _state_TextEffect = _value_TextEffect == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_TextEffect = 2; }
                catch (Exception) { _state_TextEffect = 2; }
            }
            value = _value_TextEffect;
            return _state_TextEffect == 1;
        }

        /// <inheritdoc />
        public ICachedTextEffectFormat TextEffect
        {
            get
            {
                if (!_cacheBuilt_TextEffect)
                {
                    _cacheBuilt_TextEffect = true;
                    TextEffectFormat el;
                    if (TryGetTextEffect(out el) && el != null)
                    {
                        _cache_TextEffect = new CachedTextEffectFormat(el);
                    }
                }
                return _cache_TextEffect;
            }
        }

        /// <inheritdoc />
        public bool TryGetPictureFormat(out PictureFormat value)
        {
            if (_state_PictureFormat == 0)
            {
                try
                {
                    // The last of the sub-object reads. As with the others, a failure here leaves
                    // PictureFormat returning null without affecting any other attribute.
                    _value_PictureFormat = ShapeDefinition.PictureFormat(_element);
                    _state_PictureFormat = _value_PictureFormat == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_PictureFormat = 2; }
                catch (Exception) { _state_PictureFormat = 2; }
            }
            value = _value_PictureFormat;
            return _state_PictureFormat == 1;
        }

        /// <inheritdoc />
        public ICachedPictureFormat PictureFormat
        {
            get
            {
                if (!_cacheBuilt_PictureFormat)
                {
                    // Set before the read, so a missing picture format costs one attempt in the
                    // life of this wrapper.
                    _cacheBuilt_PictureFormat = true;
                    PictureFormat el;
                    if (TryGetPictureFormat(out el) && el != null)
                    {
                        _cache_PictureFormat = new CachedPictureFormat(el);
                    }
                }
                return _cache_PictureFormat;
            }
        }

        /// <summary>Lazy list of tags associated with this shape.</summary>
        public IReadOnlyList<ICachedTag> Tags
        {
            get
            {
                if (!_materialized_Tags)
                {
                    // Set before the try, so neither an exception nor a null collection is
                    // retried. _cache_Tags then stays null rather than becoming an empty list.
                    _materialized_Tags = true;
                    try
                    {
                        // Tag entries come from ShapeDefinition, and this loop is the only place
                        // they are enumerated and wrapped.
                        var tagEntries = ShapeDefinition.Tags(_element);
                        if (tagEntries != null)
                        {
                            var list = new List<CachedTag>();
                            // Iteration runs inside the try, and _cache_Tags is assigned only
                            // after the loop completes, so an exception partway through discards
                            // the partial list. Example: if the third entry throws, Tags returns
                            // null, not two tags.
                            foreach (var entry in tagEntries)
                            {
                                // Null entries are dropped, so the list count can be lower than
                                // the number of entries enumerated.
                                if (entry != null)
                                {
                                    list.Add(new CachedTag(entry));
                                }
                            }
                            // A collection with no entries gives an empty list, which is different
                            // from the null returned when the read failed.
                            _cache_Tags = list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException) { }
                    catch (Exception) { }
                }
                // The stored IReadOnlyList<CachedTag> is returned as IReadOnlyList<ICachedTag>
                // through interface covariance, without copying.
                return _cache_Tags;
            }
        }

        /// <summary>Lazy list of nested shapes (e.g. when this shape is a Group).</summary>
        public IReadOnlyList<ICachedShape> Shapes
        {
            get
            {
                if (!_materialized_Shapes)
                {
                    // Same one-shot materialization as Tags: a failure or a null collection leaves
                    // the result null for the life of this wrapper.
                    _materialized_Shapes = true;
                    try
                    {
                        // Each element yielded here gets a new CachedShape wrapper. Nothing is
                        // read from the children at this point, so their attributes load lazily on
                        // their own first access.
                        var nested = ShapeDefinition.Shapes(_element);
                        if (nested != null)
                        {
                            var list = new List<CachedShape>();
                            foreach (var subShape in nested)
                            {
                                if (subShape != null)
                                {
                                    // Children inherit this shape's slide, master and layout
                                    // context and get this shape as parentShape. A nested shape
                                    // can therefore be followed up through ParentShape and still
                                    // carries the same slide context. Reading a child's Shapes
                                    // repeats this step one level deeper.
                                    list.Add(new CachedShape(subShape, parentSlide: ParentSlide, parentMaster: ParentMaster, parentCustomLayout: ParentCustomLayout, parentShape: this));
                                }
                            }
                            // As with Tags, the list is assigned only after every child is
                            // wrapped, so an exception in the middle of the loop yields null
                            // instead of a partial list.
                            _cache_Shapes = list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException) { }
                    catch (Exception) { }
                }
                // Every call after the first returns the same list instance, and with it the same
                // child wrappers and their caches.
                return _cache_Shapes;
            }
        }
    }
}

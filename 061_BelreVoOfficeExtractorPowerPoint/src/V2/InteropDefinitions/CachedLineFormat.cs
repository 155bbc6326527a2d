/*
 * Wraps a PowerPoint LineFormat COM object and lazily reads its line properties through
 * LineFormatDefinition. These cover visibility, weight, transparency, dash and line style,
 * pattern, inset pen and the arrowhead style, length and width at both ends. Each property pairs a
 * byte retrieval state with a value field. Its TryGet method calls the definition only while the
 * state is RetrievalState_Unknown, then stores Available, or NotAvailable on a missing value or a
 * COMException. ForeColor and BackColor also cache the raw ColorFormat and wrap it once in a
 * CachedColorFormat. The plain properties return the cached value and discard the success flag.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using Core = BelreVo.OfficeExtractor.PowerPoint.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Read-only line-format cache; no member writes to the underlying LineFormat.
    /// </summary>
    public sealed class CachedLineFormat : ICachedLineFormat
    {
        /// <summary>
        /// All definition calls read from this element; it is fixed for the life of the wrapper.
        /// </summary>
        private readonly LineFormat _element;

        /// <summary>
        /// Stores the element without validation; any exception a null element causes later is
        /// caught per property and recorded as a state.
        /// </summary>
        public CachedLineFormat(LineFormat element)
        {
            _element = element;
        }

        /// <summary>
        /// Raw LineFormat for members not covered here; reading through it skips the cache
        /// entirely.
        /// </summary>
        public LineFormat Element
        {
            get => _element;
        }
        
        // Accessors

        private byte    _state_Visible;
        private bool?   _value_Visible;
        /// <summary>
        /// Nullable bool pattern: a result with no value becomes NotAvailable, while false is a
        /// normal Available answer.
        /// </summary>
        public bool TryGetVisible(out bool? value)
        {
            if (this._state_Visible == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Visible = LineFormatDefinition.Visible(_element);
                    this._state_Visible = (!this._value_Visible.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    // COM failures are recorded as NotAvailable, so this property is not queried
                    // again.
                    this._state_Visible = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    // Non-COM exceptions follow the shared flag; when it is false the state is
                    // Available yet the value field is still unassigned, so the method returns
                    // true with null.
                    this._state_Visible = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            // Assigned on every path, so a false return still hands out the cached field, which is
            // null when nothing was fetched.
            value = this._value_Visible;
            return (this._state_Visible == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Null means either no value or a failed fetch; use TryGetVisible to distinguish them.
        /// </summary>
        public bool? Visible
        {
            get
            {
                TryGetVisible(out bool? value);
                return value;
            }
        }

        private byte    _state_Weight;
        private float?  _value_Weight;
        /// <summary>
        /// Weight is cached as a nullable float with no range check here; only a missing value
        /// marks it NotAvailable.
        /// </summary>
        public bool TryGetWeight(out float? value)
        {
            if (this._state_Weight == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Weight = LineFormatDefinition.Weight(_element);
                    // Example: a weight of 0f still has a value, so the state becomes Available
                    // and TryGetWeight returns true with 0.
                    this._state_Weight = (!this._value_Weight.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Weight = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Weight = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Weight;
            return (this._state_Weight == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached weight, or null whenever TryGetWeight reported it unavailable.
        /// </summary>
        public float? Weight
        {
            get
            {
                TryGetWeight(out float? value);
                return value;
            }
        }

        private byte    _state_Transparency;
        private float?  _value_Transparency;
        /// <summary>
        /// Transparency uses the same nullable float handling as Weight, with its own fields, so
        /// one failing does not affect the other.
        /// </summary>
        public bool TryGetTransparency(out float? value)
        {
            if (this._state_Transparency == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Transparency = LineFormatDefinition.Transparency(_element);
                    // Any numeric transparency, including 0, counts as Available; the value is
                    // stored exactly as the definition returns it.
                    this._state_Transparency = (!this._value_Transparency.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Transparency = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Transparency = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Transparency;
            return (this._state_Transparency == Core.Constants.RetrievalState_Available);
        }

        public float? Transparency
        {
            get
            {
                TryGetTransparency(out float? value);
                return value;
            }
        }

        private byte                                _state_DashStyle;
        private Core.Schema.Enums.LineDashStyleType?    _value_DashStyle;
        /// <summary>
        /// DashStyle is held as the project's nullable LineDashStyleType, so callers compare with
        /// Core.Schema.Enums members, not the interop enum.
        /// </summary>
        public bool TryGetDashStyle(out Core.Schema.Enums.LineDashStyleType? value)
        {
            if (this._state_DashStyle == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_DashStyle = LineFormatDefinition.DashStyle(_element);
                    this._state_DashStyle = (!this._value_DashStyle.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_DashStyle = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_DashStyle = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_DashStyle;
            return (this._state_DashStyle == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Null when no dash style could be read.
        /// </summary>
        public Core.Schema.Enums.LineDashStyleType? DashStyle
        {
            get
            {
                TryGetDashStyle(out Core.Schema.Enums.LineDashStyleType? value);
                return value;
            }
        }

        private byte                                _state_Style;
        private Core.Schema.Enums.LineStyleType?    _value_Style;
        /// <summary>
        /// Style, the line's single or compound form, is cached separately from DashStyle; reading
        /// one never triggers the other's fetch.
        /// </summary>
        public bool TryGetStyle(out Core.Schema.Enums.LineStyleType? value)
        {
            if (this._state_Style == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Style = LineFormatDefinition.Style(_element);
                    this._state_Style = (!this._value_Style.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Style = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Style = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Style;
            return (this._state_Style == Core.Constants.RetrievalState_Available);
        }

        public Core.Schema.Enums.LineStyleType? Style
        {
            get
            {
                TryGetStyle(out Core.Schema.Enums.LineStyleType? value);
                return value;
            }
        }

        private byte                            _state_Pattern;
        private Core.Schema.Enums.PatternType?  _value_Pattern;
        /// <summary>
        /// Pattern is stored as the project's PatternType; a value-less result is treated as
        /// NotAvailable.
        /// </summary>
        public bool TryGetPattern(out Core.Schema.Enums.PatternType? value)
        {
            if (this._state_Pattern == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_Pattern = LineFormatDefinition.Pattern(_element);
                    this._state_Pattern = (!this._value_Pattern.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_Pattern = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_Pattern = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_Pattern;
            return (this._state_Pattern == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached pattern, or null if unavailable.
        /// </summary>
        public Core.Schema.Enums.PatternType? Pattern
        {
            get
            {
                TryGetPattern(out Core.Schema.Enums.PatternType? value);
                return value;
            }
        }

        private byte    _state_InsetPen;
        private bool?   _value_InsetPen;
        /// <summary>
        /// InsetPen is a nullable bool like Visible, so a false value is reported as Available.
        /// </summary>
        public bool TryGetInsetPen(out bool? value)
        {
            if (this._state_InsetPen == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_InsetPen = LineFormatDefinition.InsetPen(_element);
                    this._state_InsetPen = (!this._value_InsetPen.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_InsetPen = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_InsetPen = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_InsetPen;
            return (this._state_InsetPen == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Null means unread, unavailable or failed; TryGetInsetPen tells which case applies.
        /// </summary>
        public bool? InsetPen
        {
            get
            {
                TryGetInsetPen(out bool? value);
                return value;
            }
        }

        private byte                                _state_BeginArrowheadStyle;
        private Core.Schema.Enums.LineArrowheadStyle?   _value_BeginArrowheadStyle;
        /// <summary>
        /// The begin arrowhead style has its own state, separate from the end arrowhead even though
        /// both use LineArrowheadStyle.
        /// </summary>
        public bool TryGetBeginArrowheadStyle(out Core.Schema.Enums.LineArrowheadStyle? value)
        {
            if (this._state_BeginArrowheadStyle == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_BeginArrowheadStyle = LineFormatDefinition.BeginArrowheadStyle(_element);
                    this._state_BeginArrowheadStyle = (!this._value_BeginArrowheadStyle.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_BeginArrowheadStyle = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_BeginArrowheadStyle = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_BeginArrowheadStyle;
            return (this._state_BeginArrowheadStyle == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the begin style from cache after the first call.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadStyle? BeginArrowheadStyle
        {
            get
            {
                TryGetBeginArrowheadStyle(out Core.Schema.Enums.LineArrowheadStyle? value);
                return value;
            }
        }

        private byte                                _state_EndArrowheadStyle;
        private Core.Schema.Enums.LineArrowheadStyle?   _value_EndArrowheadStyle;
        /// <summary>
        /// End arrowhead style, fetched once through LineFormatDefinition.EndArrowheadStyle and
        /// cached independently of the begin style.
        /// </summary>
        public bool TryGetEndArrowheadStyle(out Core.Schema.Enums.LineArrowheadStyle? value)
        {
            if (this._state_EndArrowheadStyle == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_EndArrowheadStyle = LineFormatDefinition.EndArrowheadStyle(_element);
                    this._state_EndArrowheadStyle = (!this._value_EndArrowheadStyle.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_EndArrowheadStyle = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_EndArrowheadStyle = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_EndArrowheadStyle;
            return (this._state_EndArrowheadStyle == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached end style, or null.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadStyle? EndArrowheadStyle
        {
            get
            {
                TryGetEndArrowheadStyle(out Core.Schema.Enums.LineArrowheadStyle? value);
                return value;
            }
        }

        private byte                                    _state_BeginArrowheadLength;
        private Core.Schema.Enums.LineArrowheadLength?  _value_BeginArrowheadLength;
        /// <summary>
        /// Begin arrowhead length is kept in the project's LineArrowheadLength enum; the end length
        /// has its own fields.
        /// </summary>
        public bool TryGetBeginArrowheadLength(out Core.Schema.Enums.LineArrowheadLength? value)
        {
            if (this._state_BeginArrowheadLength == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_BeginArrowheadLength = LineFormatDefinition.BeginArrowheadLength(_element);
                    this._state_BeginArrowheadLength = (!this._value_BeginArrowheadLength.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_BeginArrowheadLength = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_BeginArrowheadLength = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_BeginArrowheadLength;
            return (this._state_BeginArrowheadLength == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Null when the begin length could not be read.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadLength? BeginArrowheadLength
        {
            get
            {
                TryGetBeginArrowheadLength(out Core.Schema.Enums.LineArrowheadLength? value);
                return value;
            }
        }

        private byte                                    _state_EndArrowheadLength;
        private Core.Schema.Enums.LineArrowheadLength?  _value_EndArrowheadLength;
        /// <summary>
        /// Mirrors TryGetBeginArrowheadLength for the line's end, using separate state and value
        /// fields.
        /// </summary>
        public bool TryGetEndArrowheadLength(out Core.Schema.Enums.LineArrowheadLength? value)
        {
            if (this._state_EndArrowheadLength == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_EndArrowheadLength = LineFormatDefinition.EndArrowheadLength(_element);
                    this._state_EndArrowheadLength = (!this._value_EndArrowheadLength.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_EndArrowheadLength = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_EndArrowheadLength = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_EndArrowheadLength;
            return (this._state_EndArrowheadLength == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached end length, or null.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadLength? EndArrowheadLength
        {
            get
            {
                TryGetEndArrowheadLength(out Core.Schema.Enums.LineArrowheadLength? value);
                return value;
            }
        }

        private byte                                    _state_BeginArrowheadWidth;
        private Core.Schema.Enums.LineArrowheadWidth?   _value_BeginArrowheadWidth;
        /// <summary>
        /// Begin arrowhead width, held as the project's LineArrowheadWidth; a missing value becomes
        /// NotAvailable.
        /// </summary>
        public bool TryGetBeginArrowheadWidth(out Core.Schema.Enums.LineArrowheadWidth? value)
        {
            if (this._state_BeginArrowheadWidth == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_BeginArrowheadWidth = LineFormatDefinition.BeginArrowheadWidth(_element);
                    this._state_BeginArrowheadWidth = (!this._value_BeginArrowheadWidth.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_BeginArrowheadWidth = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_BeginArrowheadWidth = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_BeginArrowheadWidth;
            return (this._state_BeginArrowheadWidth == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached begin width, or null.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadWidth? BeginArrowheadWidth
        {
            get
            {
                TryGetBeginArrowheadWidth(out Core.Schema.Enums.LineArrowheadWidth? value);
                return value;
            }
        }

        private byte                                    _state_EndArrowheadWidth;
        private Core.Schema.Enums.LineArrowheadWidth?   _value_EndArrowheadWidth;
        /// <summary>
        /// End arrowhead width, cached under its own state so the begin and end widths are fetched
        /// separately.
        /// </summary>
        public bool TryGetEndArrowheadWidth(out Core.Schema.Enums.LineArrowheadWidth? value)
        {
            if (this._state_EndArrowheadWidth == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_EndArrowheadWidth = LineFormatDefinition.EndArrowheadWidth(_element);
                    this._state_EndArrowheadWidth = (!this._value_EndArrowheadWidth.HasValue ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_EndArrowheadWidth = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_EndArrowheadWidth = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_EndArrowheadWidth;
            return (this._state_EndArrowheadWidth == Core.Constants.RetrievalState_Available);
        }

        /// <summary>
        /// Returns the cached end width, or null.
        /// </summary>
        public Core.Schema.Enums.LineArrowheadWidth? EndArrowheadWidth
        {
            get
            {
                TryGetEndArrowheadWidth(out Core.Schema.Enums.LineArrowheadWidth? value);
                return value;
            }
        }

        /// <summary>
        /// Four fields for a child object: the state, the raw ColorFormat, a flag marking that
        /// wrapping was attempted, and the CachedColorFormat built from it.
        /// </summary>
        private            byte                _state_ForeColor;
        private            ColorFormat         _value_ForeColor;
        private            bool                _cacheBuilt_ForeColor;
        private CachedColorFormat _cache_ForeColor;
        /// <summary>
        /// Returns the raw interop ColorFormat; the ForeColor property builds the wrapper from this
        /// result.
        /// </summary>
        public bool TryGetForeColor(out ColorFormat value)
        {
            if (this._state_ForeColor == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_ForeColor = LineFormatDefinition.ForeColor(_element);
                    // A null ColorFormat is NotAvailable, so no wrapper is ever built around it.
                    this._state_ForeColor = (this._value_ForeColor == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_ForeColor = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_ForeColor = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_ForeColor;
            return (this._state_ForeColor == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Wraps the foreground color once and returns that same wrapper on every read, or null if
        /// no color was obtained.
        /// </summary>
        public ICachedColorFormat ForeColor
        {
            get
            {
                if (!this._cacheBuilt_ForeColor)
                {
                    // The flag is set before fetching, so a failed fetch leaves the wrapper null
                    // for good instead of retrying on each read.
                    this._cacheBuilt_ForeColor = true;
                    // The null test guards the exceptional path, which can report Available with a
                    // null value when the shared flag is false.
                    if (TryGetForeColor(out ColorFormat value) && value != null)
                    {
                        this._cache_ForeColor = new CachedColorFormat(value);
                    }
                }

                return this._cache_ForeColor;
            }
        }

        private            byte                _state_BackColor;
        private            ColorFormat         _value_BackColor;
        private            bool                _cacheBuilt_BackColor;
        private CachedColorFormat _cache_BackColor;
        /// <summary>
        /// Raw background ColorFormat, fetched with its own state, separate from ForeColor.
        /// </summary>
        public bool TryGetBackColor(out ColorFormat value)
        {
            if (this._state_BackColor == Core.Constants.RetrievalState_Unknown)
            {
                try
                {
                    this._value_BackColor = LineFormatDefinition.BackColor(_element);
                    this._state_BackColor = (this._value_BackColor == null ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
                catch (COMException)
                {
                    this._state_BackColor = Core.Constants.RetrievalState_NotAvailable;
                }
                catch (Exception)
                {
                    this._state_BackColor = (Core.Constants.DefaultToRetrievalState_NotAvailableWhenExceptional ? Core.Constants.RetrievalState_NotAvailable : Core.Constants.RetrievalState_Available);
                }
            }

            value = this._value_BackColor;
            return (this._state_BackColor == Core.Constants.RetrievalState_Available);
        }
        /// <summary>
        /// Builds the background-color wrapper on first read, following the same once-only rule as
        /// ForeColor.
        /// </summary>
        public ICachedColorFormat BackColor
        {
            get
            {
                if (!this._cacheBuilt_BackColor)
                {
                    this._cacheBuilt_BackColor = true;
                    if (TryGetBackColor(out ColorFormat value) && value != null)
                    {
                        // Created once, so every caller shares the wrapper's own lazily filled
                        // cache.
                        this._cache_BackColor = new CachedColorFormat(value);
                    }
                }

                // Null when the background color was unavailable or its fetch failed.
                return this._cache_BackColor;
            }
        }
    }
}

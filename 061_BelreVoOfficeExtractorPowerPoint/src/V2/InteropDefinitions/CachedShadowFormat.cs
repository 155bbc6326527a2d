/*
 * Reads a shadow's properties from either a PowerPoint interop ShadowFormat or an Office core
 * ShadowFormat and caches each result so the COM object is asked at most once per property. Each
 * TryGet method works the same way. On its first call it passes whichever wrapped object is
 * non-null to the matching ShadowFormatDefinition helper, stores the value, and records a state
 * byte. Later calls return the stored value without touching COM. The plain properties call their
 * TryGet method and drop its bool, and ForeColor lazily wraps the colour object in a
 * CachedColorFormat once.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Each constructor sets only one of the two wrapped elements, so every read checks which one
    /// is non-null before calling the shared ShadowFormatDefinition helpers.
    /// </summary>
    public sealed class CachedShadowFormat : ICachedShadowFormat
    {
        /// <summary>
        /// Set only by the PowerPoint constructor and null otherwise; reads try it first.
        /// </summary>
        private readonly Microsoft.Office.Interop.PowerPoint.ShadowFormat _element_0;
        /// <summary>
        /// Set only by the Office core constructor and null otherwise; reads use it only when the
        /// PowerPoint element is null.
        /// </summary>
        private readonly Microsoft.Office.Core.ShadowFormat _element_1;

        /// <summary>
        /// Each state byte starts at 0, meaning not yet read. It becomes 1 when a non-null value
        /// was cached and 2 when the value is null or the read threw, so a failed read is never
        /// retried.
        /// </summary>
        private byte _state_Visible;
        private bool? _value_Visible;
        private byte _state_Style;
        private ShadowStyle? _value_Style;
        private byte _state_Type;
        private ShadowType? _value_Type;
        private byte _state_Transparency;
        private float? _value_Transparency;
        private byte _state_Size;
        private float? _value_Size;
        private byte _state_Blur;
        private float? _value_Blur;
        private byte _state_OffsetX;
        private float? _value_OffsetX;
        private byte _state_OffsetY;
        private float? _value_OffsetY;
        private byte _state_RotateWithShape;
        private bool? _value_RotateWithShape;
        private byte _state_Obscured;
        private bool? _value_Obscured;

        // Cache for ForeColor
        private bool _cacheBuilt_ForeColor;
        /// <summary>
        /// Stays null when no element is wrapped, the helper returns null, or the helper throws.
        /// </summary>
        private CachedColorFormat _cache_ForeColor;

        /// <summary>
        /// The argument is not checked. If null is passed, both elements stay null and every TryGet
        /// caches state 2 with a null value.
        /// </summary>
        public CachedShadowFormat(Microsoft.Office.Interop.PowerPoint.ShadowFormat e0)
        {
            _element_0 = e0;
        }
        public CachedShadowFormat(Microsoft.Office.Core.ShadowFormat e0)
        {
            _element_1 = e0;
        }



        /// <summary>
        /// Returns true only when Visible was read and is non-null. The out value is null
        /// otherwise, and it comes from the cache after the first call.
        /// </summary>
        public bool TryGetVisible(out bool? value)
        {
            if (_state_Visible == 0)
            {
                try
                {
                    // The PowerPoint element takes priority, though only one is ever set by the
                    // constructors.
                    if (_element_0 != null)
                        this._value_Visible = ShadowFormatDefinition.Visible(this._element_0);
                    else if (_element_1 != null)
                        this._value_Visible = ShadowFormatDefinition.Visible(this._element_1);
                    else
                        this._value_Visible = default;
                    // A null result is recorded as state 2, just like a failure. For example, if
                    // the helper yields null, this call and all later calls return false with a
                    // null value.
                    this._state_Visible = this._value_Visible is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    // The assignment above never finished, so _value_Visible keeps its initial
                    // null and the failure is cached like an absent value.
                    this._state_Visible = 2;
                }
                catch (Exception)
                {
                    // Any other exception is cached the same way, so a read never throws to the
                    // caller.
                    this._state_Visible = 2;
                }
            }
            // The value is handed out even when the state is 2; in that case it is null.
            value = this._value_Visible;
            return _state_Visible == 1;
        }

        public bool? Visible
        {
            // The bool result is discarded because a null value already signals that Visible could
            // not be read.
            get { var _ = TryGetVisible(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps as TryGetVisible, applied to the shadow style.
        /// </summary>
        public bool TryGetStyle(out ShadowStyle? value)
        {
            if (_state_Style == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Style = ShadowFormatDefinition.Style(this._element_0);
                    else if (_element_1 != null)
                        this._value_Style = ShadowFormatDefinition.Style(this._element_1);
                    else
                        this._value_Style = default;
                    // A null style is stored as state 2, so later calls return false without
                    // another COM call.
                    this._state_Style = this._value_Style is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Style = 2;
                }
                catch (Exception)
                {
                    this._state_Style = 2;
                }
            }
            value = this._value_Style;
            return _state_Style == 1;
        }

        public ShadowStyle? Style
        {
            get { var _ = TryGetStyle(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the shadow type. Its name matches
        /// object.GetType in spelling only; the parameter list differs, so it is an overload, not a
        /// clash.
        /// </summary>
        public bool TryGetType(out ShadowType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Type = ShadowFormatDefinition.Type(this._element_0);
                    else if (_element_1 != null)
                        this._value_Type = ShadowFormatDefinition.Type(this._element_1);
                    else
                        this._value_Type = default;
                    this._state_Type = this._value_Type is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Type = 2;
                }
                catch (Exception)
                {
                    this._state_Type = 2;
                }
            }
            value = this._value_Type;
            return _state_Type == 1;
        }

        /// <summary>
        /// This property hides nothing on object; it is the cached ShadowType and is read through
        /// TryGetType.
        /// </summary>
        public ShadowType? Type
        {
            get { var _ = TryGetType(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the transparency float. A real value of 0 is
        /// non-null, so it still gives state 1.
        /// </summary>
        public bool TryGetTransparency(out float? value)
        {
            if (_state_Transparency == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Transparency = ShadowFormatDefinition.Transparency(this._element_0);
                    else if (_element_1 != null)
                        this._value_Transparency = ShadowFormatDefinition.Transparency(this._element_1);
                    else
                        this._value_Transparency = default;
                    this._state_Transparency = this._value_Transparency is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Transparency = 2;
                }
                catch (Exception)
                {
                    this._state_Transparency = 2;
                }
            }
            value = this._value_Transparency;
            return _state_Transparency == 1;
        }

        public float? Transparency
        {
            get { var _ = TryGetTransparency(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the shadow size.
        /// </summary>
        public bool TryGetSize(out float? value)
        {
            if (_state_Size == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Size = ShadowFormatDefinition.Size(this._element_0);
                    else if (_element_1 != null)
                        this._value_Size = ShadowFormatDefinition.Size(this._element_1);
                    else
                        this._value_Size = default;
                    this._state_Size = this._value_Size is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Size = 2;
                }
                catch (Exception)
                {
                    this._state_Size = 2;
                }
            }
            value = this._value_Size;
            return _state_Size == 1;
        }

        public float? Size
        {
            get { var _ = TryGetSize(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the blur value.
        /// </summary>
        public bool TryGetBlur(out float? value)
        {
            if (_state_Blur == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Blur = ShadowFormatDefinition.Blur(this._element_0);
                    else if (_element_1 != null)
                        this._value_Blur = ShadowFormatDefinition.Blur(this._element_1);
                    else
                        this._value_Blur = default;
                    this._state_Blur = this._value_Blur is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Blur = 2;
                }
                catch (Exception)
                {
                    this._state_Blur = 2;
                }
            }
            value = this._value_Blur;
            return _state_Blur == 1;
        }

        public float? Blur
        {
            get { var _ = TryGetBlur(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the horizontal offset. A zero offset is still
        /// a cached success, distinct from the null that marks failure.
        /// </summary>
        public bool TryGetOffsetX(out float? value)
        {
            if (_state_OffsetX == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_OffsetX = ShadowFormatDefinition.OffsetX(this._element_0);
                    else if (_element_1 != null)
                        this._value_OffsetX = ShadowFormatDefinition.OffsetX(this._element_1);
                    else
                        this._value_OffsetX = default;
                    this._state_OffsetX = this._value_OffsetX is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_OffsetX = 2;
                }
                catch (Exception)
                {
                    this._state_OffsetX = 2;
                }
            }
            value = this._value_OffsetX;
            return _state_OffsetX == 1;
        }

        public float? OffsetX
        {
            get { var _ = TryGetOffsetX(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to the vertical offset.
        /// </summary>
        public bool TryGetOffsetY(out float? value)
        {
            if (_state_OffsetY == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_OffsetY = ShadowFormatDefinition.OffsetY(this._element_0);
                    else if (_element_1 != null)
                        this._value_OffsetY = ShadowFormatDefinition.OffsetY(this._element_1);
                    else
                        this._value_OffsetY = default;
                    this._state_OffsetY = this._value_OffsetY is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_OffsetY = 2;
                }
                catch (Exception)
                {
                    this._state_OffsetY = 2;
                }
            }
            value = this._value_OffsetY;
            return _state_OffsetY == 1;
        }

        public float? OffsetY
        {
            get { var _ = TryGetOffsetY(out var _tmp); return _tmp; }
        }

        /// <summary>
        /// Same lazy read-and-cache steps, applied to RotateWithShape. A false result is non-null
        /// and returns true from this method.
        /// </summary>
        public bool TryGetRotateWithShape(out bool? value)
        {
            if (_state_RotateWithShape == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_RotateWithShape = ShadowFormatDefinition.RotateWithShape(this._element_0);
                    else if (_element_1 != null)
                        this._value_RotateWithShape = ShadowFormatDefinition.RotateWithShape(this._element_1);
                    else
                        this._value_RotateWithShape = default;
                    this._state_RotateWithShape = this._value_RotateWithShape is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_RotateWithShape = 2;
                }
                catch (Exception)
                {
                    this._state_RotateWithShape = 2;
                }
            }
            value = this._value_RotateWithShape;
            return _state_RotateWithShape == 1;
        }

        public bool? RotateWithShape
        {
            get { var _ = TryGetRotateWithShape(out var _tmp); return _tmp; }
        }
        
        /// <summary>
        /// Same lazy read-and-cache steps, applied to Obscured.
        /// </summary>
        public bool TryGetObscured(out bool? value)
        {
            if (_state_Obscured == 0)
            {
                try
                {
                    if (_element_0 != null)
                        this._value_Obscured = ShadowFormatDefinition.Obscured(this._element_0);
                    else if (_element_1 != null)
                        this._value_Obscured = ShadowFormatDefinition.Obscured(this._element_1);
                    else
                        this._value_Obscured = default;
                    this._state_Obscured = this._value_Obscured is {} ? (byte) 1 : (byte) 2;
                }
                catch (COMException)
                {
                    this._state_Obscured = 2;
                }
                catch (Exception)
                {
                    this._state_Obscured = 2;
                }
            }
            value = this._value_Obscured;
            return _state_Obscured == 1;
        }

        public bool? Obscured
        {
            get { var _ = TryGetObscured(out var _tmp); return _tmp; }
        }
        
        /// <summary>
        /// Unlike the value properties, this has no state byte: a single flag guards a one-time
        /// build, and the getter returns null whenever no colour could be obtained.
        /// </summary>
        public ICachedColorFormat ForeColor
        {
            get
            {
                if (!_cacheBuilt_ForeColor)
                {
                    // The flag is raised before the COM call, so an exception thrown below still
                    // prevents any retry on later reads.
                    _cacheBuilt_ForeColor = true;
                    if (_element_0 != null)
                    {
                        try
                        {
                            // Reads the colour from the PowerPoint element. The result is wrapped
                            // in a CachedColorFormat, which then does its own lazy caching of
                            // colour values.
                            var foreColor = ShadowFormatDefinition.ForeColor(_element_0);
                            // A null colour leaves the cache null, and no wrapper is created
                            // around nothing.
                            if (foreColor != null) {
                                _cache_ForeColor = new CachedColorFormat(foreColor);
                            }
                        }
                        catch (COMException)
                        {
                        }
                        catch (Exception)
                        {
                        }
                    }
                    else if (_element_1 != null)
                    {
                        // The same build is run against the Office core element when the
                        // PowerPoint element is null. Exceptions are swallowed so the getter never
                        // throws.
                        try
                        {
                            var foreColor = ShadowFormatDefinition.ForeColor(_element_1);
                            if (foreColor != null) {
                                _cache_ForeColor = new CachedColorFormat(foreColor);
                            }
                        }
                        catch (COMException)
                        {
                        }
                        catch (Exception)
                        {
                        }
                    }
                }

                // Returns the wrapper built on the first call, or null. The same instance is
                // returned on every call, so callers share its cached colour state.
                return _cache_ForeColor;
            }
        }
    }
}

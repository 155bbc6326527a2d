/*
 * Wraps one fill-format object, from either the PowerPoint interop library or the shared Office
 * Core library, and reads its properties through FillFormatDefinition only when a caller first
 * asks for them. Each scalar property has a TryGet method that fetches once, records in a state
 * byte whether a value was obtained, and reuses that outcome on every later call. Each matching
 * property getter forwards to that method and drops the success flag. The two color properties and
 * the gradient-stop list are built once into child cached wrappers. Null results and every
 * exception are turned into "unavailable" rather than passed on to the caller.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Collections.Generic;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    
    /// <summary>
    /// Only one of the two wrapped references is ever set by a constructor, and every member tries
    /// _element_0 first and _element_1 second. Each property therefore reads from whichever library
    /// object this instance was created with.
    /// </summary>
    public sealed class CachedFillFormat : ICachedFillFormat
    {
        /// <summary>
        /// Set only by the PowerPoint-interop constructor and null otherwise; when it is non-null,
        /// every member reads from it and never looks at _element_1.
        /// </summary>
        private readonly Microsoft.Office.Interop.PowerPoint.FillFormat _element_0;
        
        /// <summary>
        /// Set only by the Office Core constructor; members read it only when _element_0 is null,
        /// which holds for every instance built through this constructor.
        /// </summary>
        private readonly Microsoft.Office.Core.FillFormat _element_1;
        
        // Type field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_Type;
        
        /// <summary>
        /// Stays null while _state_Type is 0 or 2, so it is non-null exactly when the state is 1;
        /// the same rule holds for each _value_ field paired with a state byte below.
        /// </summary>
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.FillType> _value_Type;
        
        // Visible field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_Visible;
        
        /// <summary>
        /// A fetched false is kept as a loaded value, distinct from null, which here means not yet
        /// fetched or unavailable.
        /// </summary>
        private System.Nullable<bool> _value_Visible;
        
        // Transparency field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_Transparency;
        
        private System.Nullable<float> _value_Transparency;
        
        // RotateWithShape field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_RotateWithShape;
        
        private System.Nullable<bool> _value_RotateWithShape;
        
        // Pattern field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_Pattern;
        
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PatternType> _value_Pattern;
        
        // GradientColorType field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_GradientColorType;
        
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientColorType> _value_GradientColorType;
        
        // GradientStyle field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_GradientStyle;
        
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientStyleType> _value_GradientStyle;
        
        // GradientVariant field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_GradientVariant;
        
        private System.Nullable<int> _value_GradientVariant;
        
        // GradientAngle field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_GradientAngle;
        
        private System.Nullable<float> _value_GradientAngle;
        
        // TextureName field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureName;
        
        /// <summary>
        /// Unlike the other cached values this is a reference type, so null plays the role that an
        /// empty Nullable plays elsewhere.
        /// </summary>
        private string _value_TextureName;
        
        // TextureType field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureType;
        
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureType> _value_TextureType;
        
        // TextureAlignment field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureAlignment;
        
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureAlignment> _value_TextureAlignment;
        
        // TextureOffsetX field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureOffsetX;
        
        private System.Nullable<float> _value_TextureOffsetX;
        
        // TextureOffsetY field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureOffsetY;
        
        private System.Nullable<float> _value_TextureOffsetY;
        
        // TextureHorizontalScale field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureHorizontalScale;
        
        private System.Nullable<float> _value_TextureHorizontalScale;
        
        // TextureVerticalScale field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureVerticalScale;
        
        private System.Nullable<float> _value_TextureVerticalScale;
        
        // TextureTile field state: 0=unfetched, 1=loaded, 2=unavailable.
        private byte _state_TextureTile;
        
        private System.Nullable<bool> _value_TextureTile;
        
        /// <summary>
        /// Set to true before the fetch is attempted, so a fetch that fails or yields null is not
        /// retried and ForeColor keeps returning null.
        /// </summary>
        private bool _cacheBuilt_ForeColor;
        
        /// <summary>
        /// Stays null when no wrapped object exists, when the fetched color is null, or when the
        /// fetch threw.
        /// </summary>
        private CachedColorFormat _cache_ForeColor;
        
        /// <summary>
        /// Works the same way as the ForeColor flag: once this is true, BackColor returns
        /// _cache_BackColor without touching the wrapped object again.
        /// </summary>
        private bool _cacheBuilt_BackColor;
        
        private CachedColorFormat _cache_BackColor;
        
        /// <summary>
        /// Marks that GradientStops has already made its one attempt, whether or not that attempt
        /// produced a list.
        /// </summary>
        private bool _materialized_GradientStops;
        
        /// <summary>
        /// Either null, meaning unavailable, or a fully built list; a list that was only partly
        /// built is never stored here.
        /// </summary>
        private IReadOnlyList<CachedGradientStop> _cache_GradientStops;
        
        /// <summary>
        /// Leaves _element_1 null, so every property reads from the PowerPoint-interop fill object.
        /// If null is passed, both references stay null and every property ends up unavailable.
        /// </summary>
        public CachedFillFormat(Microsoft.Office.Interop.PowerPoint.FillFormat e0)
        {
            this._element_0 = e0;
        }
        
        /// <summary>
        /// Leaves _element_0 null, so each property falls through to the Office Core branch. All
        /// state bytes start at 0, meaning nothing is fetched until first use.
        /// </summary>
        public CachedFillFormat(Microsoft.Office.Core.FillFormat e0)
        {
            this._element_1 = e0;
        }
        
        /// <summary>
        /// Returns true exactly when a non-null value was obtained, and the out value is null
        /// whenever it returns false. For example, a first call whose fetch yields a value sets the
        /// state to 1 and returns true; a second call skips the fetch and returns the same value.
        /// If the first fetch throws, the state becomes 2 and every later call returns false and
        /// null without retrying.
        /// </summary>
        public bool TryGetType(out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.FillType> value)
        {
            // Only the unfetched state triggers a fetch, so the wrapped object is queried at most
            // once for this property for the lifetime of the instance.
            if ((this._state_Type == 0))
            {
                try
                {
                    // The PowerPoint object takes priority. Because each constructor sets only one
                    // reference, at most one of these branches can actually apply.
                    if ((this._element_0 != null))
                    {
                        this._value_Type = FillFormatDefinition.Type(this._element_0);
                    }
                    else
                    {
                        // FillFormatDefinition.Type has an overload for the Office Core fill
                        // object as well, so both branches produce the same enum type.
                        if ((this._element_1 != null))
                        {
                            this._value_Type = FillFormatDefinition.Type(this._element_1);
                        }
                        else
                        {
                            // Reached only when the constructor was given null; the null result
                            // falls into state 2 on the next step.
                            this._value_Type = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.FillType>);
                        }
                    }
                    // A null result from FillFormatDefinition counts as unavailable rather than
                    // loaded, so the state alone tells whether _value_Type holds a value.
                    this._state_Type = ((this._value_Type == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    // The failed assignment left _value_Type null, so the unavailable state and
                    // the null value stay consistent.
                    this._state_Type = ((byte)(2));
                }
                catch (System.Exception )
                {
                    // Any other exception type is also recorded as unavailable instead of escaping
                    // to the caller, and is likewise never retried.
                    this._state_Type = ((byte)(2));
                }
            }
            // Runs on every call, including cached ones, so the out parameter always reflects the
            // single stored outcome.
            value = this._value_Type;
            return (this._state_Type == 1);
        }
        
        /// <summary>
        /// Callers that only need the value can use this getter; an unavailable Type and a missing
        /// one both come back as null.
        /// </summary>
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.FillType> Type
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.FillType> value;
                // The boolean result is discarded because the out value is already null exactly
                // when the call returns false.
                this.TryGetType(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Follows the same fetch-once pattern as TryGetType. A return of true with value false
        /// means the fill was read as not visible, while a return of false means nothing could be
        /// read.
        /// </summary>
        public bool TryGetVisible(out System.Nullable<bool> value)
        {
            if ((this._state_Visible == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_Visible = FillFormatDefinition.Visible(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_Visible = FillFormatDefinition.Visible(this._element_1);
                        }
                        else
                        {
                            this._value_Visible = default(System.Nullable<bool>);
                        }
                    }
                    // A null Nullable<bool> here means no answer was obtained; false is a real
                    // answer and lands in state 1.
                    this._state_Visible = ((this._value_Visible == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_Visible = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_Visible = ((byte)(2));
                }
            }
            value = this._value_Visible;
            return (this._state_Visible == 1);
        }
        
        public System.Nullable<bool> Visible
        {
            get
            {
                System.Nullable<bool> value;
                this.TryGetVisible(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for the transparency number; whatever float comes back is cached as
        /// is, with no range check or conversion applied here.
        /// </summary>
        public bool TryGetTransparency(out System.Nullable<float> value)
        {
            if ((this._state_Transparency == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_Transparency = FillFormatDefinition.Transparency(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_Transparency = FillFormatDefinition.Transparency(this._element_1);
                        }
                        else
                        {
                            this._value_Transparency = default(System.Nullable<float>);
                        }
                    }
                    // Any non-null float, including 0, is stored as loaded, so a zero transparency
                    // is kept as a real value and is not confused with unavailable.
                    this._state_Transparency = ((this._value_Transparency == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_Transparency = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_Transparency = ((byte)(2));
                }
            }
            value = this._value_Transparency;
            return (this._state_Transparency == 1);
        }
        
        public System.Nullable<float> Transparency
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetTransparency(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for RotateWithShape. An exception from either library object leaves
        /// the state at 2 and the value null, and the property is not asked for again.
        /// </summary>
        public bool TryGetRotateWithShape(out System.Nullable<bool> value)
        {
            if ((this._state_RotateWithShape == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_RotateWithShape = FillFormatDefinition.RotateWithShape(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_RotateWithShape = FillFormatDefinition.RotateWithShape(this._element_1);
                        }
                        else
                        {
                            this._value_RotateWithShape = default(System.Nullable<bool>);
                        }
                    }
                    this._state_RotateWithShape = ((this._value_RotateWithShape == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_RotateWithShape = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_RotateWithShape = ((byte)(2));
                }
            }
            value = this._value_RotateWithShape;
            return (this._state_RotateWithShape == 1);
        }
        
        /// <summary>
        /// Returns null both before a successful read is possible and after a failed one, since
        /// TryGetRotateWithShape sets nothing else.
        /// </summary>
        public System.Nullable<bool> RotateWithShape
        {
            get
            {
                System.Nullable<bool> value;
                this.TryGetRotateWithShape(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the pattern enum using the same 0/1/2 state scheme. Both library branches go
        /// through FillFormatDefinition.Pattern overloads that return the schema PatternType.
        /// </summary>
        public bool TryGetPattern(
                out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PatternType> value)
        {
            if ((this._state_Pattern == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_Pattern = FillFormatDefinition.Pattern(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_Pattern = FillFormatDefinition.Pattern(this._element_1);
                        }
                        else
                        {
                            this._value_Pattern = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PatternType>);
                        }
                    }
                    this._state_Pattern = ((this._value_Pattern == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_Pattern = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_Pattern = ((byte)(2));
                }
            }
            value = this._value_Pattern;
            return (this._state_Pattern == 1);
        }
        
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PatternType> Pattern
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.PatternType> value;
                this.TryGetPattern(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for the gradient color type. It is independent of the other gradient
        /// members, so reading it neither reads nor caches GradientStyle, GradientVariant,
        /// GradientAngle or GradientStops.
        /// </summary>
        public bool TryGetGradientColorType(
                out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientColorType> value)
        {
            if ((this._state_GradientColorType == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_GradientColorType = FillFormatDefinition.GradientColorType(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_GradientColorType = FillFormatDefinition.GradientColorType(this._element_1);
                        }
                        else
                        {
                            this._value_GradientColorType = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientColorType>);
                        }
                    }
                    this._state_GradientColorType = ((this._value_GradientColorType == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_GradientColorType = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_GradientColorType = ((byte)(2));
                }
            }
            value = this._value_GradientColorType;
            return (this._state_GradientColorType == 1);
        }
        
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientColorType> GradientColorType
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientColorType> value;
                this.TryGetGradientColorType(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the gradient style as the schema GradientStyleType enum; the state byte records
        /// whether the single read succeeded.
        /// </summary>
        public bool TryGetGradientStyle(
                out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientStyleType> value)
        {
            if ((this._state_GradientStyle == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_GradientStyle = FillFormatDefinition.GradientStyle(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_GradientStyle = FillFormatDefinition.GradientStyle(this._element_1);
                        }
                        else
                        {
                            this._value_GradientStyle = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientStyleType>);
                        }
                    }
                    this._state_GradientStyle = ((this._value_GradientStyle == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_GradientStyle = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_GradientStyle = ((byte)(2));
                }
            }
            value = this._value_GradientStyle;
            return (this._state_GradientStyle == 1);
        }
        
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientStyleType> GradientStyle
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.GradientStyleType> value;
                this.TryGetGradientStyle(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the gradient variant as an int. Any integer returned, including 0 or a negative
        /// number, counts as loaded because only null is treated as missing.
        /// </summary>
        public bool TryGetGradientVariant(out System.Nullable<int> value)
        {
            if ((this._state_GradientVariant == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_GradientVariant = FillFormatDefinition.GradientVariant(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_GradientVariant = FillFormatDefinition.GradientVariant(this._element_1);
                        }
                        else
                        {
                            this._value_GradientVariant = default(System.Nullable<int>);
                        }
                    }
                    this._state_GradientVariant = ((this._value_GradientVariant == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_GradientVariant = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_GradientVariant = ((byte)(2));
                }
            }
            value = this._value_GradientVariant;
            return (this._state_GradientVariant == 1);
        }
        
        public System.Nullable<int> GradientVariant
        {
            get
            {
                System.Nullable<int> value;
                this.TryGetGradientVariant(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for the gradient angle; the float is stored exactly as
        /// FillFormatDefinition returns it.
        /// </summary>
        public bool TryGetGradientAngle(out System.Nullable<float> value)
        {
            if ((this._state_GradientAngle == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_GradientAngle = FillFormatDefinition.GradientAngle(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_GradientAngle = FillFormatDefinition.GradientAngle(this._element_1);
                        }
                        else
                        {
                            this._value_GradientAngle = default(System.Nullable<float>);
                        }
                    }
                    this._state_GradientAngle = ((this._value_GradientAngle == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_GradientAngle = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_GradientAngle = ((byte)(2));
                }
            }
            value = this._value_GradientAngle;
            return (this._state_GradientAngle == 1);
        }
        
        public System.Nullable<float> GradientAngle
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetGradientAngle(out value);
                return value;
            }
        }
        
        public bool TryGetTextureName(out string value)
        {
            if ((this._state_TextureName == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureName = FillFormatDefinition.TextureName(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureName = FillFormatDefinition.TextureName(this._element_1);
                        }
                        else
                        {
                            // Written as a plain null instead of default(...) because the field is
                            // a string, not a Nullable.
                            this._value_TextureName = null;
                        }
                    }
                    // A null name means unavailable, so callers cannot tell a missing texture name
                    // apart from a failed read.
                    this._state_TextureName = ((this._value_TextureName == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureName = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureName = ((byte)(2));
                }
            }
            value = this._value_TextureName;
            return (this._state_TextureName == 1);
        }
        
        /// <summary>
        /// Gives null for unavailable and may give an empty string when that is what was read.
        /// </summary>
        public string TextureName
        {
            get
            {
                string value;
                this.TryGetTextureName(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for the texture type enum, following the same priority of _element_0
        /// over _element_1.
        /// </summary>
        public bool TryGetTextureType(out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureType> value)
        {
            if ((this._state_TextureType == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureType = FillFormatDefinition.TextureType(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureType = FillFormatDefinition.TextureType(this._element_1);
                        }
                        else
                        {
                            this._value_TextureType = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureType>);
                        }
                    }
                    this._state_TextureType = ((this._value_TextureType == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureType = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureType = ((byte)(2));
                }
            }
            value = this._value_TextureType;
            return (this._state_TextureType == 1);
        }
        
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureType> TextureType
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureType> value;
                this.TryGetTextureType(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the texture alignment enum. A failed read is remembered, and later calls return
        /// false without touching COM again.
        /// </summary>
        public bool TryGetTextureAlignment(
                out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureAlignment> value)
        {
            if ((this._state_TextureAlignment == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureAlignment = FillFormatDefinition.TextureAlignment(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureAlignment = FillFormatDefinition.TextureAlignment(this._element_1);
                        }
                        else
                        {
                            this._value_TextureAlignment = default(System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureAlignment>);
                        }
                    }
                    this._state_TextureAlignment = ((this._value_TextureAlignment == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureAlignment = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureAlignment = ((byte)(2));
                }
            }
            value = this._value_TextureAlignment;
            return (this._state_TextureAlignment == 1);
        }
        
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureAlignment> TextureAlignment
        {
            get
            {
                System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.TextureAlignment> value;
                this.TryGetTextureAlignment(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for the horizontal texture offset. It shares no state with
        /// TextureOffsetY, so each axis makes its own single attempt.
        /// </summary>
        public bool TryGetTextureOffsetX(out System.Nullable<float> value)
        {
            if ((this._state_TextureOffsetX == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureOffsetX = FillFormatDefinition.TextureOffsetX(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureOffsetX = FillFormatDefinition.TextureOffsetX(this._element_1);
                        }
                        else
                        {
                            this._value_TextureOffsetX = default(System.Nullable<float>);
                        }
                    }
                    this._state_TextureOffsetX = ((this._value_TextureOffsetX == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureOffsetX = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureOffsetX = ((byte)(2));
                }
            }
            value = this._value_TextureOffsetX;
            return (this._state_TextureOffsetX == 1);
        }
        
        public System.Nullable<float> TextureOffsetX
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetTextureOffsetX(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Vertical counterpart of TryGetTextureOffsetX, with its own independent state byte and
        /// cached value.
        /// </summary>
        public bool TryGetTextureOffsetY(out System.Nullable<float> value)
        {
            if ((this._state_TextureOffsetY == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureOffsetY = FillFormatDefinition.TextureOffsetY(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureOffsetY = FillFormatDefinition.TextureOffsetY(this._element_1);
                        }
                        else
                        {
                            this._value_TextureOffsetY = default(System.Nullable<float>);
                        }
                    }
                    this._state_TextureOffsetY = ((this._value_TextureOffsetY == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureOffsetY = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureOffsetY = ((byte)(2));
                }
            }
            value = this._value_TextureOffsetY;
            return (this._state_TextureOffsetY == 1);
        }
        
        public System.Nullable<float> TextureOffsetY
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetTextureOffsetY(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the horizontal texture scale float; any value other than null, zero included, is
        /// treated as loaded.
        /// </summary>
        public bool TryGetTextureHorizontalScale(out System.Nullable<float> value)
        {
            if ((this._state_TextureHorizontalScale == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureHorizontalScale = FillFormatDefinition.TextureHorizontalScale(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureHorizontalScale = FillFormatDefinition.TextureHorizontalScale(this._element_1);
                        }
                        else
                        {
                            this._value_TextureHorizontalScale = default(System.Nullable<float>);
                        }
                    }
                    this._state_TextureHorizontalScale = ((this._value_TextureHorizontalScale == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureHorizontalScale = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureHorizontalScale = ((byte)(2));
                }
            }
            value = this._value_TextureHorizontalScale;
            return (this._state_TextureHorizontalScale == 1);
        }
        
        public System.Nullable<float> TextureHorizontalScale
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetTextureHorizontalScale(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Caches the vertical texture scale independently of the horizontal one, so one can be
        /// loaded while the other is unavailable.
        /// </summary>
        public bool TryGetTextureVerticalScale(out System.Nullable<float> value)
        {
            if ((this._state_TextureVerticalScale == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureVerticalScale = FillFormatDefinition.TextureVerticalScale(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureVerticalScale = FillFormatDefinition.TextureVerticalScale(this._element_1);
                        }
                        else
                        {
                            this._value_TextureVerticalScale = default(System.Nullable<float>);
                        }
                    }
                    this._state_TextureVerticalScale = ((this._value_TextureVerticalScale == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureVerticalScale = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureVerticalScale = ((byte)(2));
                }
            }
            value = this._value_TextureVerticalScale;
            return (this._state_TextureVerticalScale == 1);
        }
        
        public System.Nullable<float> TextureVerticalScale
        {
            get
            {
                System.Nullable<float> value;
                this.TryGetTextureVerticalScale(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Fetch-once reader for whether the texture tiles. As with Visible, a loaded false is a
        /// real answer and differs from the null returned when unavailable.
        /// </summary>
        public bool TryGetTextureTile(out System.Nullable<bool> value)
        {
            if ((this._state_TextureTile == 0))
            {
                try
                {
                    if ((this._element_0 != null))
                    {
                        this._value_TextureTile = FillFormatDefinition.TextureTile(this._element_0);
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            this._value_TextureTile = FillFormatDefinition.TextureTile(this._element_1);
                        }
                        else
                        {
                            this._value_TextureTile = default(System.Nullable<bool>);
                        }
                    }
                    this._state_TextureTile = ((this._value_TextureTile == null) ? ((byte)(2)) : ((byte)(1)));
                }
                catch (System.Runtime.InteropServices.COMException )
                {
                    this._state_TextureTile = ((byte)(2));
                }
                catch (System.Exception )
                {
                    this._state_TextureTile = ((byte)(2));
                }
            }
            value = this._value_TextureTile;
            return (this._state_TextureTile == 1);
        }
        
        public System.Nullable<bool> TextureTile
        {
            get
            {
                System.Nullable<bool> value;
                this.TryGetTextureTile(out value);
                return value;
            }
        }
        
        /// <summary>
        /// Builds a CachedColorFormat around the fore color object on first access and returns the
        /// same instance on every later access. It returns null when there is no wrapped object,
        /// when the library returns no color, or when the read throws.
        /// </summary>
        public ICachedColorFormat ForeColor
        {
            get
            {
                if ((this._cacheBuilt_ForeColor == false))
                {
                    // Setting the flag before the fetch means that, even if the fetch throws,
                    // later calls skip straight to the return below.
                    this._cacheBuilt_ForeColor = true;
                    // Each branch holds its own try, because the two libraries return different
                    // ColorFormat types and CachedColorFormat is built from either one.
                    if ((this._element_0 != null))
                    {
                        try
                        {
                            // The PowerPoint overload yields a PowerPoint ColorFormat, which is
                            // wrapped without reading any of its members here.
                            Microsoft.Office.Interop.PowerPoint.ColorFormat razorValue = FillFormatDefinition.ForeColor(this._element_0);
                            // A null color object leaves the cache null, which the caller sees the
                            // same way as a failed read.
                            if ((razorValue != null))
                            {
                                this._cache_ForeColor = new CachedColorFormat(razorValue);
                            }
                        }
                        catch (System.Runtime.InteropServices.COMException )
                        {
                        }
                        catch (System.Exception )
                        {
                        }
                    }
                    else
                    {
                        // Office Core path; it is reached only when _element_0 is null, so the
                        // first branch never both ran and fell through to this one.
                        if ((this._element_1 != null))
                        {
                            try
                            {
                                // The Office Core overload returns the Office Core ColorFormat
                                // type, which CachedColorFormat also accepts.
                                Microsoft.Office.Core.ColorFormat razorValue = FillFormatDefinition.ForeColor(this._element_1);
                                if ((razorValue != null))
                                {
                                    this._cache_ForeColor = new CachedColorFormat(razorValue);
                                }
                            }
                            catch (System.Runtime.InteropServices.COMException )
                            {
                            }
                            catch (System.Exception )
                            {
                            }
                        }
                    }
                }
                // The concrete CachedColorFormat is returned through the ICachedColorFormat
                // interface that this property exposes.
                return this._cache_ForeColor;
            }
        }
        
        /// <summary>
        /// Mirrors ForeColor for the back color: one attempt, a shared wrapper instance afterward,
        /// and null for every failure case.
        /// </summary>
        public ICachedColorFormat BackColor
        {
            get
            {
                if ((this._cacheBuilt_BackColor == false))
                {
                    // Flagged before the attempt so that an exception or a null color is final for
                    // this instance.
                    this._cacheBuilt_BackColor = true;
                    if ((this._element_0 != null))
                    {
                        try
                        {
                            Microsoft.Office.Interop.PowerPoint.ColorFormat razorValue = FillFormatDefinition.BackColor(this._element_0);
                            if ((razorValue != null))
                            {
                                this._cache_BackColor = new CachedColorFormat(razorValue);
                            }
                        }
                        catch (System.Runtime.InteropServices.COMException )
                        {
                        }
                        catch (System.Exception )
                        {
                        }
                    }
                    else
                    {
                        if ((this._element_1 != null))
                        {
                            try
                            {
                                Microsoft.Office.Core.ColorFormat razorValue = FillFormatDefinition.BackColor(this._element_1);
                                if ((razorValue != null))
                                {
                                    this._cache_BackColor = new CachedColorFormat(razorValue);
                                }
                            }
                            catch (System.Runtime.InteropServices.COMException )
                            {
                            }
                            catch (System.Exception )
                            {
                            }
                        }
                    }
                }
                // Later calls return this field directly, so the child wrapper and its own cached
                // values are reused.
                return this._cache_BackColor;
            }
        }
        
        /// <summary>
        /// Reads the gradient stops once and wraps each non-null stop in a CachedGradientStop. For
        /// example, stops a, null and b become a two-item list. The result is null when unavailable
        /// and an empty list when the source yields no stops.
        /// </summary>
        public IReadOnlyList<ICachedGradientStop> GradientStops
        {
            get
            {
                if ((this._materialized_GradientStops == false))
                {
                    // Set before the try block, so a failed enumeration is not repeated and the
                    // property keeps returning null.
                    this._materialized_GradientStops = true;
                    // A single try covers both branches and the whole enumeration, so an exception
                    // partway through leaves the partly filled local list unassigned.
                    try
                    {
                        if ((this._element_0 != null))
                        {
                            // Even for the PowerPoint fill object, the stops come back as Office
                            // Core GradientStop items, so both branches use the same element type.
                            System.Collections.Generic.IEnumerable<Microsoft.Office.Core.GradientStop> razorValue = FillFormatDefinition.GradientStops(this._element_0);
                            if ((razorValue != null))
                            {
                                // Filled locally and assigned only after enumeration completes,
                                // which keeps _cache_GradientStops either null or complete.
                                System.Collections.Generic.List<CachedGradientStop> list_0 = new System.Collections.Generic.List<CachedGradientStop>();
                                foreach (Microsoft.Office.Core.GradientStop item in razorValue)
                                {
                                    // Null entries are dropped, so the list may have fewer items
                                    // than the source sequence but never contains null.
                                    if ((item != null))
                                    {
                                        list_0.Add(new CachedGradientStop(item));
                                    }
                                }
                                // Stored only after every stop has been wrapped; a List of
                                // CachedGradientStop can be returned as the interface list through
                                // covariance of IReadOnlyList.
                                this._cache_GradientStops = list_0;
                            }
                        }
                        else
                        {
                            if ((this._element_1 != null))
                            {
                                // The Office Core branch builds the list in the same way, reached
                                // only when the wrapped object came from the Office Core
                                // constructor.
                                System.Collections.Generic.IEnumerable<Microsoft.Office.Core.GradientStop> razorValue = FillFormatDefinition.GradientStops(this._element_1);
                                if ((razorValue != null))
                                {
                                    System.Collections.Generic.List<CachedGradientStop> list_1 = new System.Collections.Generic.List<CachedGradientStop>();
                                    foreach (Microsoft.Office.Core.GradientStop item in razorValue)
                                    {
                                        if ((item != null))
                                        {
                                            list_1.Add(new CachedGradientStop(item));
                                        }
                                    }
                                    // As in the first branch, assignment happens only after
                                    // enumeration finishes without throwing.
                                    this._cache_GradientStops = list_1;
                                }
                            }
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException )
                    {
                    }
                    catch (System.Exception )
                    {
                    }
                }
                // Callers receive the stored list itself on every access, so the same list
                // instance is shared by all callers.
                return this._cache_GradientStops;
            }
        }
    }
}

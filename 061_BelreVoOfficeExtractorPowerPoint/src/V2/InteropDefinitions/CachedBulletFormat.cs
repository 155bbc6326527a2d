namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Contracts;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Wrappers;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Memoized read-only cached view over a <see cref="BulletFormat2"/>, <see cref="BulletFormat"/>.
    /// </summary>
    /// <remarks>
    /// Every accessor uses a tri-state cache (unknown, cached, miss). When
    /// the underlying COM call returns <see langword="null"/>,
    /// <see cref="COMException"/>, or any other <see cref="Exception"/>, the
    /// cache settles in the miss state and the accessor returns
    /// <see langword="null"/> from then on without re-invoking COM. Set-once
    /// accessors materialize on the first <c>TryGet</c> call. Cached wrapper
    /// interfaces are built once on first access.
    /// </remarks>
    public sealed class CachedBulletFormat : ICachedBulletFormat
    {
        /// <summary>
        /// Only one of the two elements is ever set, one by each constructor. When present, the
        /// BulletFormat2 source takes precedence in every accessor.
        /// </summary>
        private readonly BulletFormat2 _element_0;
        private readonly BulletFormat _element_1;
        /// <summary>
        /// Each _state_ byte follows the same scheme: 0 means unread, 1 means a non-null value is
        /// cached, and 2 means a miss. _value_ fields are nullable, so a miss surfaces as null.
        /// </summary>
        private byte _state_Type;
        private BulletType? _value_Type;
        private byte _state_Character;
        private int? _value_Character;
        private byte _state_CharacterString;
        private string _value_CharacterString;
        private byte _state_RelativeSize;
        private float? _value_RelativeSize;
        private byte _state_UseTextColor;
        private bool? _value_UseTextColor;
        private byte _state_UseTextFont;
        private bool? _value_UseTextFont;
        private byte _state_StartValue;
        private int? _value_StartValue;
        private byte _state_Number;
        private int? _value_Number;
        private byte _state_Style;
        private NumberedBulletStyle? _value_Style;
        private byte _state_Visible;
        private bool? _value_Visible;
        /// <summary>
        /// This is set before the COM call, so a thrown or null Font read is remembered as a miss.
        /// </summary>
        private bool _cacheBuilt_Font;
        private CachedFont _cache_Font;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedBulletFormat"/> class.
        /// </summary>
        /// <param name="e0">The PowerPoint element to wrap.</param>
        public CachedBulletFormat(BulletFormat2 e0)
        {
            // _element_1 stays null, so every accessor uses the BulletFormat2 path.
            _element_0 = e0;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedBulletFormat"/> class.
        /// </summary>
        /// <param name="e0">The PowerPoint element to wrap.</param>
        public CachedBulletFormat(BulletFormat e0)
        {
            // _element_0 stays null, so every accessor falls through to the BulletFormat path.
            _element_1 = e0;
        }

        /// <summary>Attempts to read <c>Type</c> from the element, caching the outcome.</summary>
        public bool TryGetType(out BulletType? value)
        {
            // Only the first call queries COM. Later calls replay the stored value or the miss.
            if (_state_Type == 0)
            {
                try
                {
                    // The BulletFormat2 source wins when present. If neither source is set, the
                    // default (null) is stored, which becomes a miss.
                    if (_element_0 != null) { _value_Type = BulletFormatDefinition.Type(_element_0); }
                    else if (_element_1 != null) { _value_Type = BulletFormatDefinition.Type(_element_1); }
                    else { _value_Type = default; }
                    // A null value from the definition helper counts as a miss, just like an
                    // exception.
                    _state_Type = _value_Type != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Type = 2; }
                catch (Exception) { _state_Type = 2; }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>Returns the cached <c>Type</c>, reading it on the first access.</summary>
        public BulletType? Type
        {
            get { BulletType? _v; TryGetType(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Character</c> from the element, caching the outcome.</summary>
        public bool TryGetCharacter(out int? value)
        {
            if (_state_Character == 0)
            {
                try
                {
                    // The same precedence applies: the BulletFormat2 source first, then
                    // BulletFormat, and otherwise null, which is a miss.
                    if (_element_0 != null) { _value_Character = BulletFormatDefinition.Character(_element_0); }
                    else if (_element_1 != null) { _value_Character = BulletFormatDefinition.Character(_element_1); }
                    else { _value_Character = default; }
                    _state_Character = _value_Character != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Character = 2; }
                catch (Exception) { _state_Character = 2; }
            }
            value = _value_Character;
            return _state_Character == 1;
        }

        /// <summary>Returns the cached <c>Character</c>, reading it on the first access.</summary>
        public int? Character
        {
            get { int? _v; TryGetCharacter(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>CharacterString</c> from the element, caching the outcome.</summary>
        public bool TryGetCharacterString(out string value)
        {
            if (_state_CharacterString == 0)
            {
                try
                {
                    // A null string from either source is stored as a miss. An empty string is a
                    // non-null value and is cached as a success.
                    if (_element_0 != null) { _value_CharacterString = BulletFormatDefinition.CharacterString(_element_0); }
                    else if (_element_1 != null) { _value_CharacterString = BulletFormatDefinition.CharacterString(_element_1); }
                    else { _value_CharacterString = default; }
                    _state_CharacterString = _value_CharacterString != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_CharacterString = 2; }
                catch (Exception) { _state_CharacterString = 2; }
            }
            value = _value_CharacterString;
            return _state_CharacterString == 1;
        }

        /// <summary>Returns the cached <c>CharacterString</c>, reading it on the first access.</summary>
        public string CharacterString
        {
            get { string _v; TryGetCharacterString(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>RelativeSize</c> from the element, caching the outcome.</summary>
        public bool TryGetRelativeSize(out float? value)
        {
            if (_state_RelativeSize == 0)
            {
                try
                {
                    // The same precedence applies. A zero size is non-null and is cached as a
                    // value, not as a miss.
                    if (_element_0 != null) { _value_RelativeSize = BulletFormatDefinition.RelativeSize(_element_0); }
                    else if (_element_1 != null) { _value_RelativeSize = BulletFormatDefinition.RelativeSize(_element_1); }
                    else { _value_RelativeSize = default; }
                    _state_RelativeSize = _value_RelativeSize != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_RelativeSize = 2; }
                catch (Exception) { _state_RelativeSize = 2; }
            }
            value = _value_RelativeSize;
            return _state_RelativeSize == 1;
        }

        /// <summary>Returns the cached <c>RelativeSize</c>, reading it on the first access.</summary>
        public float? RelativeSize
        {
            get { float? _v; TryGetRelativeSize(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>UseTextColor</c> from the element, caching the outcome.</summary>
        public bool TryGetUseTextColor(out bool? value)
        {
            if (_state_UseTextColor == 0)
            {
                try
                {
                    // A false value is non-null and is cached as a success. Only null or an
                    // exception counts as a miss.
                    if (_element_0 != null) { _value_UseTextColor = BulletFormatDefinition.UseTextColor(_element_0); }
                    else if (_element_1 != null) { _value_UseTextColor = BulletFormatDefinition.UseTextColor(_element_1); }
                    else { _value_UseTextColor = default; }
                    _state_UseTextColor = _value_UseTextColor != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_UseTextColor = 2; }
                catch (Exception) { _state_UseTextColor = 2; }
            }
            value = _value_UseTextColor;
            return _state_UseTextColor == 1;
        }

        /// <summary>Returns the cached <c>UseTextColor</c>, reading it on the first access.</summary>
        public bool? UseTextColor
        {
            get { bool? _v; TryGetUseTextColor(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>UseTextFont</c> from the element, caching the outcome.</summary>
        public bool TryGetUseTextFont(out bool? value)
        {
            if (_state_UseTextFont == 0)
            {
                try
                {
                    if (_element_0 != null) { _value_UseTextFont = BulletFormatDefinition.UseTextFont(_element_0); }
                    else if (_element_1 != null) { _value_UseTextFont = BulletFormatDefinition.UseTextFont(_element_1); }
                    else { _value_UseTextFont = default; }
                    _state_UseTextFont = _value_UseTextFont != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_UseTextFont = 2; }
                catch (Exception) { _state_UseTextFont = 2; }
            }
            value = _value_UseTextFont;
            return _state_UseTextFont == 1;
        }

        /// <summary>Returns the cached <c>UseTextFont</c>, reading it on the first access.</summary>
        public bool? UseTextFont
        {
            get { bool? _v; TryGetUseTextFont(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>StartValue</c> from the element, caching the outcome.</summary>
        public bool TryGetStartValue(out int? value)
        {
            if (_state_StartValue == 0)
            {
                try
                {
                    // The same precedence applies. A zero or negative value from COM is still
                    // non-null and is cached as a success.
                    if (_element_0 != null) { _value_StartValue = BulletFormatDefinition.StartValue(_element_0); }
                    else if (_element_1 != null) { _value_StartValue = BulletFormatDefinition.StartValue(_element_1); }
                    else { _value_StartValue = default; }
                    _state_StartValue = _value_StartValue != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_StartValue = 2; }
                catch (Exception) { _state_StartValue = 2; }
            }
            value = _value_StartValue;
            return _state_StartValue == 1;
        }

        /// <summary>Returns the cached <c>StartValue</c>, reading it on the first access.</summary>
        public int? StartValue
        {
            get { int? _v; TryGetStartValue(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Number</c> from the element, caching the outcome.</summary>
        public bool TryGetNumber(out int? value)
        {
            if (_state_Number == 0)
            {
                try
                {
                    // The same precedence applies. The value is read once and not refreshed if the
                    // underlying bullet changes later.
                    if (_element_0 != null) { _value_Number = BulletFormatDefinition.Number(_element_0); }
                    else if (_element_1 != null) { _value_Number = BulletFormatDefinition.Number(_element_1); }
                    else { _value_Number = default; }
                    _state_Number = _value_Number != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Number = 2; }
                catch (Exception) { _state_Number = 2; }
            }
            value = _value_Number;
            return _state_Number == 1;
        }

        /// <summary>Returns the cached <c>Number</c>, reading it on the first access.</summary>
        public int? Number
        {
            get { int? _v; TryGetNumber(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Style</c> from the element, caching the outcome.</summary>
        public bool TryGetStyle(out NumberedBulletStyle? value)
        {
            if (_state_Style == 0)
            {
                try
                {
                    // The same precedence applies. Any enum value returned, including unexpected
                    // ones, is cached as a success.
                    if (_element_0 != null) { _value_Style = BulletFormatDefinition.Style(_element_0); }
                    else if (_element_1 != null) { _value_Style = BulletFormatDefinition.Style(_element_1); }
                    else { _value_Style = default; }
                    _state_Style = _value_Style != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Style = 2; }
                catch (Exception) { _state_Style = 2; }
            }
            value = _value_Style;
            return _state_Style == 1;
        }

        /// <summary>Returns the cached <c>Style</c>, reading it on the first access.</summary>
        public NumberedBulletStyle? Style
        {
            get { NumberedBulletStyle? _v; TryGetStyle(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Visible</c> from the element, caching the outcome.</summary>
        public bool TryGetVisible(out bool? value)
        {
            if (_state_Visible == 0)
            {
                try
                {
                    // The same precedence applies. A false value is a cached success, distinct
                    // from the null of a miss.
                    if (_element_0 != null) { _value_Visible = BulletFormatDefinition.Visible(_element_0); }
                    else if (_element_1 != null) { _value_Visible = BulletFormatDefinition.Visible(_element_1); }
                    else { _value_Visible = default; }
                    _state_Visible = _value_Visible != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Visible = 2; }
                catch (Exception) { _state_Visible = 2; }
            }
            value = _value_Visible;
            return _state_Visible == 1;
        }

        /// <summary>Returns the cached <c>Visible</c>, reading it on the first access.</summary>
        public bool? Visible
        {
            get { bool? _v; TryGetVisible(out _v); return _v; }
        }

        /// <summary>Returns a value memoized after the first access; a failed or empty read yields <see langword="null"/>.</summary>
        public ICachedFont Font
        {
            get
            {
                if (!_cacheBuilt_Font)
                {
                    _cacheBuilt_Font = true;
                    // This mirrors the scalar accessors: the BulletFormat2 source is checked
                    // first, and with neither source set, the Font stays null.
                    if (_element_0 != null)
                    {
                        try
                        {
                            var _comObj = BulletFormatDefinition.Font(_element_0);
                            // A null COM font produces no wrapper, so the property returns null
                            // with no retry.
                            if (_comObj != null) { _cache_Font = new CachedFont(_comObj); }
                        }
                        catch (COMException) { }
                        catch (Exception) { }
                    }
                    else if (_element_1 != null)
                    {
                        try
                        {
                            var _comObj = BulletFormatDefinition.Font(_element_1);
                            if (_comObj != null) { _cache_Font = new CachedFont(_comObj); }
                        }
                        catch (COMException) { }
                        catch (Exception) { }
                    }
                }
                return _cache_Font;
            }
        }
    }
}

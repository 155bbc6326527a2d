namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Contracts;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Wrappers;
    using Microsoft.Office.Interop.PowerPoint;
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Memoized read-only cached view over a <see cref="CalloutFormat"/>.
    /// </summary>
    /// <remarks>
    /// Every accessor uses a tri-state cache (unknown, cached, miss). When
    /// the underlying COM call returns <see langword="null"/>,
    /// <see cref="COMException"/>, or any other <see cref="Exception"/>, the
    /// cache settles in the miss state and the accessor returns
    /// <see langword="null"/> from then on without re-invoking COM. Set-once
    /// accessors materialize on the first <c>TryGet</c> call.
    /// </remarks>
    public sealed class CachedCallout : ICachedCallout
    {
        /// <summary>
        /// The wrapped callout. Each property below is read from it at most once.
        /// </summary>
        private readonly CalloutFormat _element;
        /// <summary>
        /// _state_ bytes here use the same scheme: 0 means unread, 1 means a non-null value is
        /// cached, and 2 means a miss from null or an exception.
        /// </summary>
        private byte _state_Accent;
        private bool? _value_Accent;
        private byte _state_Angle;
        private CalloutAngleType? _value_Angle;
        private byte _state_AutoAttach;
        private bool? _value_AutoAttach;
        private byte _state_AutoLength;
        private bool? _value_AutoLength;
        private byte _state_Border;
        private bool? _value_Border;
        private byte _state_Drop;
        private float? _value_Drop;
        private byte _state_DropType;
        private CalloutDropType? _value_DropType;
        private byte _state_Gap;
        private float? _value_Gap;
        private byte _state_Length;
        private float? _value_Length;
        private byte _state_Type;
        private CalloutType? _value_Type;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedCallout"/> class.
        /// </summary>
        /// <param name="element">The PowerPoint element to wrap.</param>
        public CachedCallout(CalloutFormat element)
        {
            _element = element;
        }

        /// <summary>
        /// Gets the underlying PowerPoint element.
        /// </summary>
        public CalloutFormat Element { get { return _element; } }

        /// <summary>Attempts to read <c>Accent</c> from the element, caching the outcome.</summary>
        public bool TryGetAccent(out bool? value)
        {
            // Only the first call reaches COM. After a miss, the accessor keeps returning null and
            // false.
            if (_state_Accent == 0)
            {
                try
                {
                    _value_Accent = CalloutDefinition.Accent(_element);
                    // A false Accent is non-null, so it is cached as a success rather than as a
                    // miss.
                    _state_Accent = _value_Accent != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Accent = 2; }
                catch (Exception) { _state_Accent = 2; }
            }
            value = _value_Accent;
            return _state_Accent == 1;
        }

        /// <summary>Returns the cached <c>Accent</c>, reading it on the first access.</summary>
        public bool? Accent
        {
            get { bool? _v; TryGetAccent(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Angle</c> from the element, caching the outcome.</summary>
        public bool TryGetAngle(out CalloutAngleType? value)
        {
            if (_state_Angle == 0)
            {
                try
                {
                    _value_Angle = CalloutDefinition.Angle(_element);
                    // The enum value is cached as returned, with no range check here.
                    _state_Angle = _value_Angle != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Angle = 2; }
                catch (Exception) { _state_Angle = 2; }
            }
            value = _value_Angle;
            return _state_Angle == 1;
        }

        /// <summary>Returns the cached <c>Angle</c>, reading it on the first access.</summary>
        public CalloutAngleType? Angle
        {
            get { CalloutAngleType? _v; TryGetAngle(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>AutoAttach</c> from the element, caching the outcome.</summary>
        public bool TryGetAutoAttach(out bool? value)
        {
            if (_state_AutoAttach == 0)
            {
                try
                {
                    _value_AutoAttach = CalloutDefinition.AutoAttach(_element);
                    // A false value counts as a success. Only null or an exception sets state 2.
                    _state_AutoAttach = _value_AutoAttach != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_AutoAttach = 2; }
                catch (Exception) { _state_AutoAttach = 2; }
            }
            value = _value_AutoAttach;
            return _state_AutoAttach == 1;
        }

        /// <summary>Returns the cached <c>AutoAttach</c>, reading it on the first access.</summary>
        public bool? AutoAttach
        {
            get { bool? _v; TryGetAutoAttach(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>AutoLength</c> from the element, caching the outcome.</summary>
        public bool TryGetAutoLength(out bool? value)
        {
            if (_state_AutoLength == 0)
            {
                try
                {
                    _value_AutoLength = CalloutDefinition.AutoLength(_element);
                    // A false value counts as a success. Only null or an exception sets state 2.
                    _state_AutoLength = _value_AutoLength != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_AutoLength = 2; }
                catch (Exception) { _state_AutoLength = 2; }
            }
            value = _value_AutoLength;
            return _state_AutoLength == 1;
        }

        /// <summary>Returns the cached <c>AutoLength</c>, reading it on the first access.</summary>
        public bool? AutoLength
        {
            get { bool? _v; TryGetAutoLength(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Border</c> from the element, caching the outcome.</summary>
        public bool TryGetBorder(out bool? value)
        {
            if (_state_Border == 0)
            {
                try
                {
                    _value_Border = CalloutDefinition.Border(_element);
                    // A false value counts as a success. Only null or an exception sets state 2.
                    _state_Border = _value_Border != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Border = 2; }
                catch (Exception) { _state_Border = 2; }
            }
            value = _value_Border;
            return _state_Border == 1;
        }

        /// <summary>Returns the cached <c>Border</c>, reading it on the first access.</summary>
        public bool? Border
        {
            get { bool? _v; TryGetBorder(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Drop</c> from the element, caching the outcome.</summary>
        public bool TryGetDrop(out float? value)
        {
            if (_state_Drop == 0)
            {
                try
                {
                    _value_Drop = CalloutDefinition.Drop(_element);
                    // A Drop of 0 is non-null and is cached as a value, not as a miss.
                    _state_Drop = _value_Drop != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Drop = 2; }
                catch (Exception) { _state_Drop = 2; }
            }
            value = _value_Drop;
            return _state_Drop == 1;
        }

        /// <summary>Returns the cached <c>Drop</c>, reading it on the first access.</summary>
        public float? Drop
        {
            get { float? _v; TryGetDrop(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>DropType</c> from the element, caching the outcome.</summary>
        public bool TryGetDropType(out CalloutDropType? value)
        {
            if (_state_DropType == 0)
            {
                try
                {
                    _value_DropType = CalloutDefinition.DropType(_element);
                    // The enum value is cached as returned. Null or an exception is recorded as a
                    // miss.
                    _state_DropType = _value_DropType != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_DropType = 2; }
                catch (Exception) { _state_DropType = 2; }
            }
            value = _value_DropType;
            return _state_DropType == 1;
        }

        /// <summary>Returns the cached <c>DropType</c>, reading it on the first access.</summary>
        public CalloutDropType? DropType
        {
            get { CalloutDropType? _v; TryGetDropType(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Gap</c> from the element, caching the outcome.</summary>
        public bool TryGetGap(out float? value)
        {
            if (_state_Gap == 0)
            {
                try
                {
                    _value_Gap = CalloutDefinition.Gap(_element);
                    // A Gap of 0 is a cached success. Only null or an exception counts as a miss.
                    _state_Gap = _value_Gap != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Gap = 2; }
                catch (Exception) { _state_Gap = 2; }
            }
            value = _value_Gap;
            return _state_Gap == 1;
        }

        /// <summary>Returns the cached <c>Gap</c>, reading it on the first access.</summary>
        public float? Gap
        {
            get { float? _v; TryGetGap(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Length</c> from the element, caching the outcome.</summary>
        public bool TryGetLength(out float? value)
        {
            if (_state_Length == 0)
            {
                try
                {
                    _value_Length = CalloutDefinition.Length(_element);
                    // A Length of 0 is a cached success. Only null or an exception counts as a
                    // miss.
                    _state_Length = _value_Length != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Length = 2; }
                catch (Exception) { _state_Length = 2; }
            }
            value = _value_Length;
            return _state_Length == 1;
        }

        /// <summary>Returns the cached <c>Length</c>, reading it on the first access.</summary>
        public float? Length
        {
            get { float? _v; TryGetLength(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>Type</c> from the element, caching the outcome.</summary>
        public bool TryGetType(out CalloutType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = CalloutDefinition.Type(_element);
                    // The enum value is cached once and never re-read, even if the callout changes
                    // later.
                    _state_Type = _value_Type != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Type = 2; }
                catch (Exception) { _state_Type = 2; }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>Returns the cached <c>Type</c>, reading it on the first access.</summary>
        public CalloutType? Type
        {
            get { CalloutType? _v; TryGetType(out _v); return _v; }
        }
    }
}

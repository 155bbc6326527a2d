namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Contracts;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Wrappers;
    using Microsoft.Office.Interop.PowerPoint;
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Memoized read-only cached view over a <see cref="CellBorderEntry"/>.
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
    public sealed class CachedCellBorder : ICachedCellBorder
    {
        /// <summary>
        /// The wrapped border entry. Type and LineFormat are each read from it at most once.
        /// </summary>
        private readonly CellBorderEntry _element;
        /// <summary>
        /// _state_ bytes here use the same scheme: 0 means unread, 1 means a non-null value is
        /// cached, and 2 means a miss.
        /// </summary>
        private byte _state_Type;
        private CellBorderType? _value_Type;
        private byte _state_LineFormat;
        private LineFormat _value_LineFormat;
        /// <summary>
        /// This flag is kept apart from _state_LineFormat, so that a miss still marks the wrapper
        /// as built and returns null without calling COM again.
        /// </summary>
        private bool _cacheBuilt_LineFormat;
        private CachedLineFormat _cache_LineFormat;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedCellBorder"/> class.
        /// </summary>
        /// <param name="element">The PowerPoint element to wrap.</param>
        public CachedCellBorder(CellBorderEntry element)
        {
            _element = element;
        }

        /// <summary>
        /// Gets the underlying PowerPoint element.
        /// </summary>
        public CellBorderEntry Element { get { return _element; } }

        /// <summary>Attempts to read <c>Type</c> from the element, caching the outcome.</summary>
        public bool TryGetType(out CellBorderType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    // Only the first call reaches COM. A null result or an exception becomes a
                    // permanent miss.
                    _value_Type = CellBorderDefinition.Type(_element);
                    _state_Type = _value_Type != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Type = 2; }
                catch (Exception) { _state_Type = 2; }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>Returns the cached <c>Type</c>, reading it on the first access.</summary>
        public CellBorderType? Type
        {
            get { CellBorderType? _v; TryGetType(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>LineFormat</c> from the element, caching the outcome.</summary>
        public bool TryGetLineFormat(out LineFormat value)
        {
            if (_state_LineFormat == 0)
            {
                try
                {
                    _value_LineFormat = CellBorderDefinition.LineFormat(_element);
                    // The raw LineFormat is kept, so TryGetLineFormat can return it. The
                    // LineFormat property wraps it once.
                    _state_LineFormat = _value_LineFormat != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_LineFormat = 2; }
                catch (Exception) { _state_LineFormat = 2; }
            }
            value = _value_LineFormat;
            return _state_LineFormat == 1;
        }

        /// <summary>Returns a value memoized after the first access; see <see cref="TryGetLineFormat"/> for the materialization protocol.</summary>
        public ICachedLineFormat LineFormat
        {
            get
            {
                if (!_cacheBuilt_LineFormat)
                {
                    // The flag is set before the read, so a failure in TryGetLineFormat or in the
                    // wrapper constructor leaves this settled at null.
                    _cacheBuilt_LineFormat = true;
                    LineFormat _target;
                    // A wrapper is created only for state 1. A miss leaves _cache_LineFormat null
                    // from then on.
                    if (TryGetLineFormat(out _target) && _target != null) { _cache_LineFormat = new CachedLineFormat(_target); }
                }
                return _cache_LineFormat;
            }
        }
    }
}

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Contracts;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Wrappers;
    using Microsoft.Office.Interop.PowerPoint;
    using System;
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Memoized read-only cached view over a <see cref="Application"/>.
    /// </summary>
    /// <remarks>
    /// Every accessor uses a tri-state cache (unknown, cached, miss). When
    /// the underlying COM call returns <see langword="null"/>,
    /// <see cref="COMException"/>, or any other <see cref="Exception"/>, the
    /// cache settles in the miss state and the accessor returns
    /// <see langword="null"/> from then on without re-invoking COM. Set-once
    /// accessors materialize on the first <c>TryGet</c> call; the
    /// <c>IReadOnlyList</c> accessor materializes on the first
    /// <c>Presentations</c> property access. Cached <c>...Ref</c> interfaces
    /// are built once on first access.
    /// </remarks>
    public sealed class CachedApplication : ICachedApplication
    {
        /// <summary>
        /// The wrapped application object. Every accessor reads from it at most once per property,
        /// and results are kept for the lifetime of this instance.
        /// </summary>
        private readonly Application _element;
        /// <summary>
        /// Cache state for Version: 0 means not yet read, 1 means a non-null value is cached, and 2
        /// means the read failed or returned null. Once the state is nonzero, it never returns to
        /// 0.
        /// </summary>
        private byte _state_Version;
        private string _value_Version;
        private byte _state_ActivePresentation;
        private Presentation _value_ActivePresentation;
        /// <summary>
        /// This flag records only that the wrapper was attempted. It is kept apart from
        /// _state_ActivePresentation, so a miss still counts as built and yields null without a
        /// second COM call.
        /// </summary>
        private bool _cacheBuilt_ActivePresentation;
        private CachedExtractedPresentationRef _cache_ActivePresentation;
        /// <summary>
        /// This is set before the COM enumeration starts, so a failed or partial enumeration is
        /// never retried.
        /// </summary>
        private bool _materialized_Presentations;
        private IReadOnlyList<CachedExtractedPresentationRef> _cache_Presentations;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedApplication"/> class.
        /// </summary>
        /// <param name="element">The PowerPoint element to wrap.</param>
        public CachedApplication(Application element)
        {
            _element = element;
        }

        /// <summary>
        /// Gets the underlying PowerPoint element.
        /// </summary>
        public Application Element { get { return _element; } }

        /// <summary>Attempts to read <c>Version</c> from the element, caching the outcome.</summary>
        public bool TryGetVersion(out string value)
        {
            // Only the first call reaches COM. Later calls return whatever outcome was stored,
            // including a miss.
            if (_state_Version == 0)
            {
                try
                {
                    _value_Version = ApplicationDefinition.Version(_element);
                    // A null result is recorded as a miss, not as a cached value. This keeps the
                    // return value true only when there is a usable string.
                    _state_Version = _value_Version != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_Version = 2; }
                catch (Exception) { _state_Version = 2; }
            }
            // On a miss, this is null or the default, because the field was either never assigned
            // or was assigned null.
            value = _value_Version;
            return _state_Version == 1;
        }

        /// <summary>Returns the cached <c>Version</c>, reading it on the first access.</summary>
        public string Version
        {
            // The success flag is discarded here. Callers that need to tell a miss apart from a
            // value should use TryGetVersion.
            get { string _v; TryGetVersion(out _v); return _v; }
        }

        /// <summary>Attempts to read <c>ActivePresentation</c> from the element, caching the outcome.</summary>
        public bool TryGetActivePresentation(out Presentation value)
        {
            if (_state_ActivePresentation == 0)
            {
                try
                {
                    _value_ActivePresentation = ApplicationDefinition.ActivePresentation(_element);
                    _state_ActivePresentation = _value_ActivePresentation != null ? (byte)1 : (byte)2;
                }
                catch (COMException) { _state_ActivePresentation = 2; }
                catch (Exception) { _state_ActivePresentation = 2; }
            }
            value = _value_ActivePresentation;
            return _state_ActivePresentation == 1;
        }

        /// <summary>Returns a value memoized after the first access; see <see cref="TryGetActivePresentation"/> for the materialization protocol.</summary>
        public ICachedExtractedPresentationRef ActivePresentation
        {
            get
            {
                if (!_cacheBuilt_ActivePresentation)
                {
                    // The flag is set first, so that a failure inside TryGetActivePresentation or
                    // the wrapper constructor still leaves this property settled at null.
                    _cacheBuilt_ActivePresentation = true;
                    Presentation _target;
                    // The null check is redundant with state 1, but it guards the wrapper
                    // constructor against a null target.
                    if (TryGetActivePresentation(out _target) && _target != null) { _cache_ActivePresentation = new CachedExtractedPresentationRef(_target); }
                }
                return _cache_ActivePresentation;
            }
        }

        /// <summary>Returns the materialized collection memoized on first access; see the class remarks for the materialization protocol.</summary>
        public IReadOnlyList<ICachedExtractedPresentationRef> Presentations
        {
            get
            {
                if (!_materialized_Presentations)
                {
                    // This is flagged up front, so if the enumeration throws partway, the property
                    // stays null from then on instead of re-enumerating.
                    _materialized_Presentations = true;
                    try
                    {
                        var _enumerable = ApplicationDefinition.Presentations(_element);
                        // A null collection leaves _cache_Presentations null rather than empty, so
                        // callers must handle both null and an empty list.
                        if (_enumerable != null)
                        {
                            var _list = new List<CachedExtractedPresentationRef>();
                            foreach (var _comObj in _enumerable)
                            {
                                // Null entries are skipped. As a result, the list index may not
                                // match the COM collection's position. For example, if the second
                                // of three items is null, the list has 2 items.
                                if (_comObj != null) { _list.Add(new CachedExtractedPresentationRef(_comObj)); }
                            }
                            // The list is only published after the whole enumeration succeeds. An
                            // exception mid-loop discards the partial list.
                            _cache_Presentations = _list;
                        }
                    }
                    catch (COMException) { }
                    catch (Exception) { }
                }
                return _cache_Presentations;
            }
        }
    }
}

/*
 * Wraps a PowerPoint slide COM object and reads each of its properties lazily through
 * SlideDefinition, keeping the first result for the life of the wrapper. Every scalar property
 * pairs a byte state field with a value field. Its TryGet method does the lookup on the first
 * call, records whether a usable value came back and swallows any exception as unavailable; the
 * plain property forwards to TryGet and drops the flag. Object-valued properties add a second flag
 * that builds a wrapper once. Tags and Shapes are copied into lists on first read, and
 * CustomLayout and each shape receive this slide's shared master wrapper.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using Office = Microsoft.Office.Core;
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    /// <summary>
    /// Cached wrapper around a <see cref="PowerPoint.Slide"/>.
    /// </summary>
    public sealed class CachedSlide : ICachedSlide
    {
        /// <summary>
        /// Original element this wrapper is caching.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.Slide Element => _element;

        /// <summary>
        /// Position supplied by the creator through the constructor; it is not read from the slide,
        /// and it stays null when the constructor's index argument is omitted.
        /// </summary>
        public int? Index => _ctx_index;

        ///<inheritdoc cref="SlideDefinition.SlideId(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetSlideId(out int? value)
        {
            // The lookup runs only while the state is still Unknown. Once an attempt has set it to
            // Available or Unavailable, later calls return the stored value without another COM
            // call, even if the slide has changed since.
            if (_state_SlideId == CacheState.Unknown)
            {
                try
                {
                    // If SlideDefinition throws, this assignment never happens, so the value field
                    // keeps its default null and the catch marks the property Unavailable.
                    _value_SlideId = SlideDefinition.SlideId(_element);
                    // A null result counts as Unavailable, so TryGet returns false, and the null
                    // is kept rather than retried on the next call.
                    _state_SlideId = _value_SlideId.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_SlideId = CacheState.Unavailable; }
                catch (System.Exception) { _state_SlideId = CacheState.Unavailable; }
            }
            // The out value is assigned on every path, so a caller gets null together with false
            // when the read failed or returned nothing.
            value = _value_SlideId;
            return _state_SlideId == CacheState.Available;
        }

        /// <summary>
        /// Convenience form that discards the success flag, so a null here does not tell a thrown
        /// read apart from a null result; use TryGetSlideId when that matters.
        /// </summary>
        public int? SlideId { get { TryGetSlideId(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.Name(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetName(out string value)
        {
            if (_state_Name == CacheState.Unknown)
            {
                try
                {
                    _value_Name = SlideDefinition.Name(_element);
                    // Strings are judged by reference, not content: any non-null name counts as
                    // Available.
                    _state_Name = _value_Name != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Name = CacheState.Unavailable; }
                catch (System.Exception) { _state_Name = CacheState.Unavailable; }
            }
            value = _value_Name;
            return _state_Name == CacheState.Available;
        }

        public string Name { get { TryGetName(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.SlideNumber(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetSlideNumber(out int? value)
        {
            if (_state_SlideNumber == CacheState.Unknown)
            {
                try
                {
                    _value_SlideNumber = SlideDefinition.SlideNumber(_element);
                    _state_SlideNumber = _value_SlideNumber.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_SlideNumber = CacheState.Unavailable; }
                catch (System.Exception) { _state_SlideNumber = CacheState.Unavailable; }
            }
            value = _value_SlideNumber;
            return _state_SlideNumber == CacheState.Available;
        }

        public int? SlideNumber { get { TryGetSlideNumber(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.Layout(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetLayout(out Core.Schema.Enums.SlideLayoutType? value)
        {
            if (_state_Layout == CacheState.Unknown)
            {
                try
                {
                    _value_Layout = SlideDefinition.Layout(_element);
                    _state_Layout = _value_Layout.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Layout = CacheState.Unavailable; }
                catch (System.Exception) { _state_Layout = CacheState.Unavailable; }
            }
            value = _value_Layout;
            return _state_Layout == CacheState.Available;
        }

        public Core.Schema.Enums.SlideLayoutType? Layout { get { TryGetLayout(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.Design(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetDesign(out PowerPoint.Design value)
        {
            if (_state_Design == CacheState.Unknown)
            {
                try
                {
                    // The raw Design COM object is kept in _value_Design. TryGetDesign hands out
                    // that unwrapped object, while the Design property below wraps it.
                    _value_Design = SlideDefinition.Design(_element);
                    _state_Design = _value_Design != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Design = CacheState.Unavailable; }
                catch (System.Exception) { _state_Design = CacheState.Unavailable; }
            }
            value = _value_Design;
            return _state_Design == CacheState.Available;
        }

        /// <summary>
        /// Builds the CachedDesign wrapper at most once and returns the same instance on every
        /// later read, or null when TryGetDesign reports no design.
        /// </summary>
        public ICachedDesign Design
        {
            get
            {
                if (!_cacheBuilt_Design)
                {
                    // The flag is set before the lookup and construction, so a failed or null
                    // lookup is not retried. If the CachedDesign constructor throws, the exception
                    // leaves this getter and later reads return null.
                    _cacheBuilt_Design = true;
                    if (TryGetDesign(out var v) && (v) != null)
                        _cache_Design = new CachedDesign(v);
                }
                return _cache_Design;
            }
        }

        ///<inheritdoc cref="SlideDefinition.SlideMaster(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetSlideMaster(out PowerPoint.Master value)
        {
            if (_state_SlideMaster == CacheState.Unknown)
            {
                try
                {
                    _value_SlideMaster = SlideDefinition.SlideMaster(_element);
                    _state_SlideMaster = _value_SlideMaster != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_SlideMaster = CacheState.Unavailable; }
                catch (System.Exception) { _state_SlideMaster = CacheState.Unavailable; }
            }
            value = _value_SlideMaster;
            return _state_SlideMaster == CacheState.Available;
        }

        /// <summary>
        /// This is the single CachedMaster for this slide. CustomLayout and every wrapped shape
        /// receive this same instance, so master data reached through any of them shares one cache.
        /// </summary>
        public ICachedMaster SlideMaster
        {
            get
            {
                if (!_cacheBuilt_SlideMaster)
                {
                    _cacheBuilt_SlideMaster = true;
                    if (TryGetSlideMaster(out var v) && (v) != null)
                        _cache_SlideMaster = new CachedMaster(v);
                }
                return _cache_SlideMaster;
            }
        }

        ///<inheritdoc cref="SlideDefinition.CustomLayout(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetCustomLayout(out PowerPoint.CustomLayout value)
        {
            if (_state_CustomLayout == CacheState.Unknown)
            {
                try
                {
                    _value_CustomLayout = SlideDefinition.CustomLayout(_element);
                    _state_CustomLayout = _value_CustomLayout != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_CustomLayout = CacheState.Unavailable; }
                catch (System.Exception) { _state_CustomLayout = CacheState.Unavailable; }
            }
            value = _value_CustomLayout;
            return _state_CustomLayout == CacheState.Available;
        }

        public ICachedCustomLayout CustomLayout
        {
            get
            {
                if (!_cacheBuilt_CustomLayout)
                {
                    _cacheBuilt_CustomLayout = true;
                    // Reading CustomLayout also triggers the SlideMaster getter, so the first
                    // access here can make both COM lookups. When the master is unavailable, the
                    // layout wrapper is still built and receives null for its master.
                    if (TryGetCustomLayout(out var v) && (v) != null)
                        _cache_CustomLayout = new CachedCustomLayout(v, SlideMaster);
                }
                return _cache_CustomLayout;
            }
        }

        ///<inheritdoc cref="SlideDefinition.Hidden(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetHidden(out bool? value)
        {
            if (_state_Hidden == CacheState.Unknown)
            {
                try
                {
                    // Hidden is a nullable bool, so a false result is still a value and reports
                    // Available; only a null result or an exception leads to Unavailable.
                    _value_Hidden = SlideDefinition.Hidden(_element);
                    _state_Hidden = _value_Hidden.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Hidden = CacheState.Unavailable; }
                catch (System.Exception) { _state_Hidden = CacheState.Unavailable; }
            }
            value = _value_Hidden;
            return _state_Hidden == CacheState.Available;
        }

        public bool? Hidden { get { TryGetHidden(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.DisplayMasterShapes(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetDisplayMasterShapes(out bool? value)
        {
            if (_state_DisplayMasterShapes == CacheState.Unknown)
            {
                try
                {
                    _value_DisplayMasterShapes = SlideDefinition.DisplayMasterShapes(_element);
                    _state_DisplayMasterShapes = _value_DisplayMasterShapes.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_DisplayMasterShapes = CacheState.Unavailable; }
                catch (System.Exception) { _state_DisplayMasterShapes = CacheState.Unavailable; }
            }
            value = _value_DisplayMasterShapes;
            return _state_DisplayMasterShapes == CacheState.Available;
        }

        public bool? DisplayMasterShapes { get { TryGetDisplayMasterShapes(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.FollowMasterBackground(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetFollowMasterBackground(out bool? value)
        {
            if (_state_FollowMasterBackground == CacheState.Unknown)
            {
                try
                {
                    _value_FollowMasterBackground = SlideDefinition.FollowMasterBackground(_element);
                    _state_FollowMasterBackground = _value_FollowMasterBackground.HasValue ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_FollowMasterBackground = CacheState.Unavailable; }
                catch (System.Exception) { _state_FollowMasterBackground = CacheState.Unavailable; }
            }
            value = _value_FollowMasterBackground;
            return _state_FollowMasterBackground == CacheState.Available;
        }

        public bool? FollowMasterBackground { get { TryGetFollowMasterBackground(out var v); return v; } }

        ///<inheritdoc cref="SlideDefinition.Background(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetBackground(out PowerPoint.FillFormat value)
        {
            if (_state_Background == CacheState.Unknown)
            {
                try
                {
                    _value_Background = SlideDefinition.Background(_element);
                    _state_Background = _value_Background != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Background = CacheState.Unavailable; }
                catch (System.Exception) { _state_Background = CacheState.Unavailable; }
            }
            value = _value_Background;
            return _state_Background == CacheState.Available;
        }

        /// <summary>
        /// Same build-once scheme as Design: the CachedFillFormat is created on first read and that
        /// one instance is returned afterwards, so its identity is stable across reads.
        /// </summary>
        public ICachedFillFormat Background
        {
            get
            {
                if (!_cacheBuilt_Background)
                {
                    _cacheBuilt_Background = true;
                    if (TryGetBackground(out var v) && (v) != null)
                        _cache_Background = new CachedFillFormat(v);
                }
                return _cache_Background;
            }
        }

        ///<inheritdoc cref="SlideDefinition.HeadersFooters(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetHeadersFooters(out PowerPoint.HeadersFooters value)
        {
            if (_state_HeadersFooters == CacheState.Unknown)
            {
                try
                {
                    _value_HeadersFooters = SlideDefinition.HeadersFooters(_element);
                    _state_HeadersFooters = _value_HeadersFooters != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_HeadersFooters = CacheState.Unavailable; }
                catch (System.Exception) { _state_HeadersFooters = CacheState.Unavailable; }
            }
            value = _value_HeadersFooters;
            return _state_HeadersFooters == CacheState.Available;
        }

        public ICachedHeadersFooters HeadersFooters
        {
            get
            {
                if (!_cacheBuilt_HeadersFooters)
                {
                    _cacheBuilt_HeadersFooters = true;
                    if (TryGetHeadersFooters(out var v) && (v) != null)
                        _cache_HeadersFooters = new CachedHeadersFooters(v);
                }
                return _cache_HeadersFooters;
            }
        }

        ///<inheritdoc cref="SlideDefinition.NotesPage(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public bool TryGetNotesPage(out PowerPoint.Slide value)
        {
            if (_state_NotesPage == CacheState.Unknown)
            {
                try
                {
                    // The notes page comes back as a PowerPoint Slide, yet the NotesPage property
                    // wraps it in CachedNotesPage rather than in another CachedSlide.
                    _value_NotesPage = SlideDefinition.NotesPage(_element);
                    _state_NotesPage = _value_NotesPage != null ? CacheState.Available : CacheState.Unavailable;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_NotesPage = CacheState.Unavailable; }
                catch (System.Exception) { _state_NotesPage = CacheState.Unavailable; }
            }
            value = _value_NotesPage;
            return _state_NotesPage == CacheState.Available;
        }

        public ICachedNotesPage NotesPage
        {
            get
            {
                if (!_cacheBuilt_NotesPage)
                {
                    _cacheBuilt_NotesPage = true;
                    if (TryGetNotesPage(out var v) && (v) != null)
                        _cache_NotesPage = new CachedNotesPage(v);
                }
                return _cache_NotesPage;
            }
        }

        ///<inheritdoc cref="SlideDefinition.Tags(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public IReadOnlyList<ICachedTag> Tags
        {
            // Tags are copied once into a list of CachedTag wrappers, and the same list instance
            // is returned on every later read.
            get
            {
                if (!_materialized_Tags)
                {
                    // Set before enumeration, so a failure partway through is not retried. The
                    // list is assigned only after the loop finishes, so a failure leaves
                    // _cache_Tags null rather than holding a partial list.
                    _materialized_Tags = true;
                    try
                    {
                        var src = SlideDefinition.Tags(_element);
                        if (src != null)
                        {
                            var list = new List<CachedTag>();
                            foreach (var item in src)
                            {
                                // Null entries are skipped, so the list can be shorter than the
                                // source. For example, three source items of which one is null
                                // give a cached list of two wrappers, and list indexes then need
                                // not match source positions.
                                if (item != null)
                                    list.Add(new CachedTag(item));
                            }
                            _cache_Tags = list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException) { }
                    catch (System.Exception) { }
                }
                // Null when the source was null or enumeration threw, and an empty list when the
                // source had no non-null items, so callers must handle both.
                return _cache_Tags;
            }
        }

        ///<inheritdoc cref="SlideDefinition.Shapes(Microsoft.Office.Interop.PowerPoint.Slide)"/>
        public IReadOnlyList<ICachedShape> Shapes
        {
            get
            {
                if (!_materialized_Shapes)
                {
                    _materialized_Shapes = true;
                    try
                    {
                        // The Shapes list follows the same once-only copy as Tags: the flag is
                        // already set, and the list is stored only after the whole source has been
                        // enumerated.
                        var src = SlideDefinition.Shapes(_element);
                        if (src != null)
                        {
                            var list = new List<CachedShape>();
                            foreach (var item in src)
                            {
                                if (item != null)
                                    list.Add(new CachedShape(item, this, SlideMaster, null, null));
                            }
                            _cache_Shapes = list;
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException) { }
                    catch (System.Exception) { }
                }
                return _cache_Shapes;
            }
        }


        /// <summary>
        /// Raw COM slide taken from the constructor without a null check; every lookup in this
        /// class reads from it.
        /// </summary>
        private readonly PowerPoint.Slide _element;
        private readonly int? _ctx_index;

        /// <summary>
        /// Each property keeps a byte state compared against CacheState constants, paired with a
        /// value field. States start at the byte default, and the lazy lookup depends on that
        /// default matching CacheState.Unknown.
        /// </summary>
        private byte _state_SlideId;
        private int? _value_SlideId;
        private byte _state_Name;
        private string _value_Name;
        private byte _state_SlideNumber;
        private int? _value_SlideNumber;
        private byte _state_Layout;
        private Core.Schema.Enums.SlideLayoutType? _value_Layout;
        private byte _state_Design;
        private PowerPoint.Design _value_Design;
        /// <summary>
        /// Kept apart from the state fields: the state tracks the raw COM lookup, and this flag
        /// tracks whether the wrapper was built, so calling TryGetDesign alone builds no wrapper.
        /// </summary>
        private bool _cacheBuilt_Design;
        private CachedDesign _cache_Design;
        private byte _state_SlideMaster;
        private PowerPoint.Master _value_SlideMaster;
        private bool _cacheBuilt_SlideMaster;
        private CachedMaster _cache_SlideMaster;
        private byte _state_CustomLayout;
        private PowerPoint.CustomLayout _value_CustomLayout;
        private bool _cacheBuilt_CustomLayout;
        private CachedCustomLayout _cache_CustomLayout;
        private byte _state_Hidden;
        private bool? _value_Hidden;
        private byte _state_DisplayMasterShapes;
        private bool? _value_DisplayMasterShapes;
        private byte _state_FollowMasterBackground;
        private bool? _value_FollowMasterBackground;
        private byte _state_Background;
        private PowerPoint.FillFormat _value_Background;
        private bool _cacheBuilt_Background;
        private CachedFillFormat _cache_Background;
        private byte _state_HeadersFooters;
        private PowerPoint.HeadersFooters _value_HeadersFooters;
        private bool _cacheBuilt_HeadersFooters;
        private CachedHeadersFooters _cache_HeadersFooters;
        private byte _state_NotesPage;
        private PowerPoint.Slide _value_NotesPage;
        private bool _cacheBuilt_NotesPage;
        private CachedNotesPage _cache_NotesPage;
        /// <summary>
        /// Mark that enumeration of Tags or Shapes has been attempted, whether or not it succeeded.
        /// </summary>
        private bool _materialized_Tags;
        private IReadOnlyList<CachedTag> _cache_Tags;
        private bool _materialized_Shapes;
        private IReadOnlyList<CachedShape> _cache_Shapes;
        /// <summary>
        /// Stores the slide and the optional index only. No COM call happens here; every property
        /// is read on demand.
        /// </summary>
        public CachedSlide(PowerPoint.Slide element, int? index = null)
        {
            _element = element;
            _ctx_index = index;
        }
    }
}

/*
 * Wraps a PowerPoint custom layout COM object and reads each of its properties lazily, at most
 * once, through CustomLayoutDefinition, remembering either the value or the failure. Each scalar
 * property has a TryGet method that does the read and a plain property that returns the same
 * cached value, with null standing for missing or failed. Background and HeadersFooters also wrap
 * their raw COM result in a cached wrapper that is built on first access. Shapes snapshots the
 * layout's shapes into CachedShape objects that receive the parent master and this layout as
 * context. Nothing resets a state byte, so a value read once is never refreshed from the
 * underlying object.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;

/// <summary>
/// Each instance owns its own cache fields for exactly one CustomLayout, so two wrappers around the
/// same layout read the COM object independently.
/// </summary>
public sealed class CachedCustomLayout : ICachedCustomLayout
{
    /// <summary>
    /// The wrapped COM object; every lazy read goes through it, and Element exposes it unchanged.
    /// </summary>
    private readonly CustomLayout _element;
    /// <summary>
    /// Optional master supplied by the creator; it stays null when the constructor is called
    /// without one, and it is passed on to every shape built in Shapes.
    /// </summary>
    private readonly ICachedMaster _ctx_parentMaster;

            // Property cache for: Name: string — 1 = cached, 2 = missing or failed
            private byte _state_Name;
            /// <summary>
            /// A state of 0, the field default, means not yet read; the value field stays null
            /// until a read succeeds.
            /// </summary>
            private string _value_Name;

            // Property cache for: Height: float? — 1 = cached, 2 = missing or failed
            private byte _state_Height;
            private float? _value_Height;

            // Property cache for: Width: float? — 1 = cached, 2 = missing or failed
            private byte _state_Width;
            private float? _value_Width;

            // Property cache for: MatchingName: string — 1 = cached, 2 = missing or failed
            private byte _state_MatchingName;
            private string _value_MatchingName;

            // Property cache for: Preserved: bool? — 1 = cached, 2 = missing or failed
            private byte _state_Preserved;
            private bool? _value_Preserved;

            // Property cache for: DisplayMasterShapes: bool? — 1 = cached, 2 = missing or failed
            private byte _state_DisplayMasterShapes;
            private bool? _value_DisplayMasterShapes;

            // Property cache for: FollowMasterBackground: bool? — 1 = cached, 2 = missing or failed
            private byte _state_FollowMasterBackground;
            private bool? _value_FollowMasterBackground;

            // Property cache for: Background: FillFormat — 1 = cached, 2 = missing or failed
            private byte _state_Background;
            private FillFormat _value_Background;
            /// <summary>
            /// Set to true before the read is attempted, so a missing or failed background is not
            /// retried and Background keeps returning null.
            /// </summary>
            private bool _cacheBuilt_Background;
            /// <summary>
            /// Wrapper around the raw FillFormat; null when the read returned null or threw.
            /// </summary>
            private CachedFillFormat _cache_Background;

            // Property cache for: HeadersFooters: HeadersFooters — 1 = cached, 2 = missing or failed
            private byte _state_HeadersFooters;
            private HeadersFooters _value_HeadersFooters;
            private bool _cacheBuilt_HeadersFooters;
            private CachedHeadersFooters _cache_HeadersFooters;

            // Collection materialization flag for: Shapes: Shape
            private bool _materialized_Shapes;
            /// <summary>
            /// Snapshot list filled once by Shapes; it stays null if the definition returned null
            /// or the enumeration threw.
            /// </summary>
            private global::System.Collections.Generic.IReadOnlyList<CachedShape> _cache_Shapes;

            /// <summary>
            /// Only stores its arguments and makes no COM call, so any problem with the element
            /// shows up later as state 2 on the first TryGet call rather than as a constructor
            /// exception.
            /// </summary>
            public CachedCustomLayout(CustomLayout element, ICachedMaster parentMaster = null)
            {
                _element = element;
        _ctx_parentMaster = parentMaster;
            }

            public CustomLayout Element => _element;

            // Context-parent accessor: ParentMaster
            public ICachedMaster ParentMaster => _ctx_parentMaster;
            /// <summary>
            /// Reads the name on the first call only. A non-null result sets state 1 and returns
            /// true, while null or any exception sets state 2 and returns false with value null.
            /// For example, if the first call throws a COMException, that call and every later one
            /// return false without touching the COM object again.
            /// </summary>
            public bool TryGetName(out string value)
            {
                if (_state_Name == 0)
                {
                    try
                    {
                        _value_Name = CustomLayoutDefinition.Name(_element);
                        // A null result counts as missing, so it is cached as state 2 and not read
                        // again on later calls.
                        _state_Name = (byte)(_value_Name == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Name = 2; }
                    catch (Exception) { _state_Name = 2; }
                }
                // After an exception the field still holds its default null, so both failure cases
                // give a null out value.
                value = _value_Name;
                return _state_Name == 1;
            }

            /// <summary>
            /// Discards the success flag, so callers cannot tell a failed read from a missing one;
            /// use TryGetName when that difference matters.
            /// </summary>
            public string Name
            {
                get
                {
                    TryGetName(out var value);
                    return value;
                }
            }
            /// <summary>
            /// Same read-once scheme as TryGetName. For instance, if the first read returns 540,
            /// state becomes 1 and every later call yields true and 540 without a new COM call.
            /// </summary>
            public bool TryGetHeight(out float? value)
            {
                if (_state_Height == 0)
                {
                    try
                    {
                        _value_Height = CustomLayoutDefinition.Height(_element);
                        _state_Height = (byte)(_value_Height == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Height = 2; }
                    catch (Exception) { _state_Height = 2; }
                }
                value = _value_Height;
                return _state_Height == 1;
            }

            public float? Height
            {
                get
                {
                    TryGetHeight(out var value);
                    return value;
                }
            }
            public bool TryGetWidth(out float? value)
            {
                if (_state_Width == 0)
                {
                    try
                    {
                        _value_Width = CustomLayoutDefinition.Width(_element);
                        _state_Width = (byte)(_value_Width == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Width = 2; }
                    catch (Exception) { _state_Width = 2; }
                }
                value = _value_Width;
                return _state_Width == 1;
            }

            public float? Width
            {
                get
                {
                    TryGetWidth(out var value);
                    return value;
                }
            }
            /// <summary>
            /// Cached independently of Name; reading one does not trigger or affect the other.
            /// </summary>
            public bool TryGetMatchingName(out string value)
            {
                if (_state_MatchingName == 0)
                {
                    try
                    {
                        _value_MatchingName = CustomLayoutDefinition.MatchingName(_element);
                        _state_MatchingName = (byte)(_value_MatchingName == null ? 2 : 1);
                    }
                    catch (COMException) { _state_MatchingName = 2; }
                    catch (Exception) { _state_MatchingName = 2; }
                }
                value = _value_MatchingName;
                return _state_MatchingName == 1;
            }

            public string MatchingName
            {
                get
                {
                    TryGetMatchingName(out var value);
                    return value;
                }
            }
            /// <summary>
            /// A false result is a real value and gives state 1; only null gives state 2.
            /// </summary>
            public bool TryGetPreserved(out bool? value)
            {
                if (_state_Preserved == 0)
                {
                    try
                    {
                        _value_Preserved = CustomLayoutDefinition.Preserved(_element);
                        _state_Preserved = (byte)(_value_Preserved == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Preserved = 2; }
                    catch (Exception) { _state_Preserved = 2; }
                }
                value = _value_Preserved;
                return _state_Preserved == 1;
            }

            public bool? Preserved
            {
                get
                {
                    TryGetPreserved(out var value);
                    return value;
                }
            }
            /// <summary>
            /// As with Preserved, false is cached as a valid answer and only null or an exception
            /// reports false from this method.
            /// </summary>
            public bool TryGetDisplayMasterShapes(out bool? value)
            {
                if (_state_DisplayMasterShapes == 0)
                {
                    try
                    {
                        _value_DisplayMasterShapes = CustomLayoutDefinition.DisplayMasterShapes(_element);
                        _state_DisplayMasterShapes = (byte)(_value_DisplayMasterShapes == null ? 2 : 1);
                    }
                    catch (COMException) { _state_DisplayMasterShapes = 2; }
                    catch (Exception) { _state_DisplayMasterShapes = 2; }
                }
                value = _value_DisplayMasterShapes;
                return _state_DisplayMasterShapes == 1;
            }

            public bool? DisplayMasterShapes
            {
                get
                {
                    TryGetDisplayMasterShapes(out var value);
                    return value;
                }
            }
            /// <summary>
            /// The same rule applies here: false is a valid cached answer, and only null or an
            /// exception yields state 2.
            /// </summary>
            public bool TryGetFollowMasterBackground(out bool? value)
            {
                if (_state_FollowMasterBackground == 0)
                {
                    try
                    {
                        _value_FollowMasterBackground = CustomLayoutDefinition.FollowMasterBackground(_element);
                        _state_FollowMasterBackground = (byte)(_value_FollowMasterBackground == null ? 2 : 1);
                    }
                    catch (COMException) { _state_FollowMasterBackground = 2; }
                    catch (Exception) { _state_FollowMasterBackground = 2; }
                }
                value = _value_FollowMasterBackground;
                return _state_FollowMasterBackground == 1;
            }

            public bool? FollowMasterBackground
            {
                get
                {
                    TryGetFollowMasterBackground(out var value);
                    return value;
                }
            }
            /// <summary>
            /// Hands out the raw FillFormat COM object, the same instance on every call; Background
            /// builds its wrapper from this.
            /// </summary>
            public bool TryGetBackground(out FillFormat value)
            {
                if (_state_Background == 0)
                {
                    try
                    {
                        _value_Background = CustomLayoutDefinition.Background(_element);
                        _state_Background = (byte)(_value_Background == null ? 2 : 1);
                    }
                    catch (COMException) { _state_Background = 2; }
                    catch (Exception) { _state_Background = 2; }
                }
                value = _value_Background;
                return _state_Background == 1;
            }

            /// <summary>
            /// Builds the CachedFillFormat once, on first access, and returns that same wrapper
            /// afterwards, so all callers share its internal caches. Returns null when
            /// TryGetBackground fails.
            /// </summary>
            public ICachedFillFormat Background
            {
                get
                {
                    if (!_cacheBuilt_Background)
                    {
                        // Marked as built before the read, so a failure is remembered as well as a
                        // success.
                        _cacheBuilt_Background = true;
                        if (TryGetBackground(out var raw) && raw != null)
                            _cache_Background = new CachedFillFormat(raw);
                    }
                    return _cache_Background;
                }
            }

            /// <summary>
            /// Same read-once scheme; the raw HeadersFooters object is kept so the wrapper below
            /// can be built from it.
            /// </summary>
            public bool TryGetHeadersFooters(out HeadersFooters value)
            {
                if (_state_HeadersFooters == 0)
                {
                    try
                    {
                        _value_HeadersFooters = CustomLayoutDefinition.HeadersFooters(_element);
                        _state_HeadersFooters = (byte)(_value_HeadersFooters == null ? 2 : 1);
                    }
                    catch (COMException) { _state_HeadersFooters = 2; }
                    catch (Exception) { _state_HeadersFooters = 2; }
                }
                value = _value_HeadersFooters;
                return _state_HeadersFooters == 1;
            }

            /// <summary>
            /// Wraps the raw object once on first access and returns the same CachedHeadersFooters
            /// afterwards, or null if the read failed.
            /// </summary>
            public ICachedHeadersFooters HeadersFooters
            {
                get
                {
                    if (!_cacheBuilt_HeadersFooters)
                    {
                        _cacheBuilt_HeadersFooters = true;
                        if (TryGetHeadersFooters(out var raw) && raw != null)
                            _cache_HeadersFooters = new CachedHeadersFooters(raw);
                    }
                    return _cache_HeadersFooters;
                }
            }
            /// <summary>
            /// Enumerates the layout's shapes once and caches the snapshot, so later changes to the
            /// layout are not reflected. Null entries are skipped, which means the count can be
            /// lower than the number of items enumerated. An empty enumeration gives an empty list,
            /// while a null enumeration or any exception gives null.
            /// </summary>
            public global::System.Collections.Generic.IReadOnlyList<ICachedShape> Shapes
            {
                get
                {
                    if (!_materialized_Shapes)
                    {
                        // Set before the try block, so a failed enumeration is not retried on the
                        // next access.
                        _materialized_Shapes = true;
                        try
                        {
                            var enumerable = CustomLayoutDefinition.Shapes(_element);
                            if (enumerable != null)
                            {
                                var snap = new global::System.Collections.Generic.List<CachedShape>();
                                foreach (var instance in enumerable)
                                {
                                    if (instance == null) continue;
                                    // Each shape gets ParentMaster and this layout as context; the
                                    // second and fifth arguments are passed as null.
                                    snap.Add(new CachedShape(instance, null, ParentMaster, this, null));
                                }
                                // Assigned only after the loop finishes, so an exception in the
                                // middle of enumeration leaves no partial list behind.
                                _cache_Shapes = snap;
                            }
                        }
                        catch (COMException) { }
                        catch (Exception) { }
                    }
                    return _cache_Shapes;
                }
            }
}

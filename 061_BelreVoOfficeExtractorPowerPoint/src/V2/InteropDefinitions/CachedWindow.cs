/*
 * Wraps one PowerPoint DocumentWindow so that each property is read through WindowDefinition at
 * most once. It also defines JSON-bound query filters for applications and bullet formats,
 * together with their compiled matchers. Each window getter calls its TryGet method, which does
 * the interop read on first use and records a per-property state byte; later calls reuse that
 * state without touching COM again, and View also wraps the returned interop view in a CachedView
 * built once. On the query side, a Where object is deserialized with $or, $and and $not operators,
 * exposes its child nodes with path labels through GetChildren, and is turned by From into a
 * Compiled form. The compiled form's Matches tests a cached application or bullet format: it
 * checks plain predicates, then child objects, then the logical operators, and returns false at
 * the first failed test.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    /// <summary>
    /// Lazy interop-backed cache for one PowerPoint window.
    /// </summary>
    public sealed class CachedWindow : ICachedWindow
    {
        /// <summary>
        /// Interop object that every property read goes to; it is never replaced after
        /// construction, so all cached values describe this one window.
        /// </summary>
        private readonly Microsoft.Office.Interop.PowerPoint.DocumentWindow _element;

        /// <summary>
        /// Gets the backing interop element.
        /// </summary>
        public Microsoft.Office.Interop.PowerPoint.DocumentWindow Element => _element;

        /// <summary>
        /// Creates a cache for the given interop element.
        /// </summary>
        /// <param name="element">Backing interop element.</param>
        public CachedWindow(Microsoft.Office.Interop.PowerPoint.DocumentWindow element)
        {
            // Only stores the reference; no COM call happens until a property or TryGet method is
            // first used.
            _element = element;
        }

        /// <summary>
        /// Lazy backing field for <see cref="Active"/>.
        /// </summary>
        private byte _state_Active = 0;
        /// <summary>
        /// The state byte above uses 0 for not yet read, 1 for read with a non-null value, and 2
        /// for read as null or failed; every property in this class follows the same scheme.
        /// </summary>
        private System.Nullable<bool> _value_Active;

        /// <summary>
        /// Attempts to get cached <see cref="Active"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Active"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Active"/> was found.</returns>
        public bool TryGetActive(out System.Nullable<bool> value)
        {
            // Only state 0 triggers the interop read, so a failure or null result (state 2) is
            // remembered and never retried for the life of this instance.
            if (_state_Active == 0)
            {
                try
                {
                    // The read is delegated to WindowDefinition; whatever it returns or throws is
                    // settled into the state byte below.
                    _value_Active = WindowDefinition.Active(_element);
                    // A null result counts as not found, so TryGetActive returns false both when
                    // the window reports nothing and when the call fails.
                    _state_Active = _value_Active is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    // A COM failure is swallowed and recorded as state 2, leaving _value_Active at
                    // its default null.
                    _state_Active = 2;
                }
                catch (System.Exception)
                {
                    // Any other exception is handled the same way, so an exception from the
                    // WindowDefinition call never reaches the caller of this method.
                    _state_Active = 2;
                }
            }
            // The out parameter is written even when the return is false, and it is null in both
            // the failed and the null cases.
            value = _value_Active;
            // Only state 1 reports success; for example, a first call that throws sets state 2,
            // and every later call returns false with null without calling COM again.
            return _state_Active == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Active"/>.
        /// </summary>
        public System.Nullable<bool> Active
        {
            get
            {
                // The success flag is discarded, so this property cannot tell a failed read from a
                // window that reported null; use TryGetActive when that difference matters.
                TryGetActive(out System.Nullable<bool> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="Caption"/>.
        /// </summary>
        private byte _state_Caption = 0;
        /// <summary>
        /// Caption follows the same three-state scheme as Active; only a null reference counts as
        /// not found.
        /// </summary>
        private string _value_Caption;

        /// <summary>
        /// Attempts to get cached <see cref="Caption"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Caption"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Caption"/> was found.</returns>
        public bool TryGetCaption(out string value)
        {
            if (_state_Caption == 0)
            {
                try
                {
                    _value_Caption = WindowDefinition.Caption(_element);
                    // The value is a string, a reference type, so the null check tests the
                    // returned reference itself rather than a Nullable wrapper.
                    _state_Caption = _value_Caption is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Caption = 2;
                }
                catch (System.Exception)
                {
                    _state_Caption = 2;
                }
            }
            value = _value_Caption;
            return _state_Caption == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Caption"/>.
        /// </summary>
        public string Caption
        {
            get
            {
                TryGetCaption(out string resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="WindowState"/>.
        /// </summary>
        private byte _state_WindowState = 0;
        /// <summary>
        /// This class never converts values: WindowDefinition.WindowState already returns the
        /// schema enum from the interop window.
        /// </summary>
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.WindowState> _value_WindowState;

        /// <summary>
        /// Attempts to get cached <see cref="WindowState"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="WindowState"/> value, when found.</param>
        /// <returns>Whether cached <see cref="WindowState"/> was found.</returns>
        public bool TryGetWindowState(out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.WindowState> value)
        {
            if (_state_WindowState == 0)
            {
                try
                {
                    _value_WindowState = WindowDefinition.WindowState(_element);
                    // A Nullable without a value is what the null test catches, so a window with
                    // no reported state ends in state 2.
                    _state_WindowState = _value_WindowState is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_WindowState = 2;
                }
                catch (System.Exception)
                {
                    _state_WindowState = 2;
                }
            }
            value = _value_WindowState;
            return _state_WindowState == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="WindowState"/>.
        /// </summary>
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.WindowState> WindowState
        {
            get
            {
                TryGetWindowState(out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.WindowState> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="Width"/>.
        /// </summary>
        private byte _state_Width = 0;
        /// <summary>
        /// Width, Height, Top and Left each keep their own state byte, so one failing dimension
        /// does not hide the others; for example, Width can be found while Height reports false.
        /// </summary>
        private System.Nullable<float> _value_Width;

        /// <summary>
        /// Attempts to get cached <see cref="Width"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Width"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Width"/> was found.</returns>
        public bool TryGetWidth(out System.Nullable<float> value)
        {
            if (_state_Width == 0)
            {
                try
                {
                    _value_Width = WindowDefinition.Width(_element);
                    // The size is cached once, so later reads return this float even if the window
                    // has since been resized or moved.
                    _state_Width = _value_Width is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Width = 2;
                }
                catch (System.Exception)
                {
                    _state_Width = 2;
                }
            }
            value = _value_Width;
            return _state_Width == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Width"/>.
        /// </summary>
        public System.Nullable<float> Width
        {
            get
            {
                TryGetWidth(out System.Nullable<float> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="Height"/>.
        /// </summary>
        private byte _state_Height = 0;
        private System.Nullable<float> _value_Height;

        /// <summary>
        /// Attempts to get cached <see cref="Height"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Height"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Height"/> was found.</returns>
        public bool TryGetHeight(out System.Nullable<float> value)
        {
            if (_state_Height == 0)
            {
                try
                {
                    _value_Height = WindowDefinition.Height(_element);
                    _state_Height = _value_Height is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Height = 2;
                }
                catch (System.Exception)
                {
                    _state_Height = 2;
                }
            }
            value = _value_Height;
            return _state_Height == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Height"/>.
        /// </summary>
        public System.Nullable<float> Height
        {
            get
            {
                TryGetHeight(out System.Nullable<float> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="Top"/>.
        /// </summary>
        private byte _state_Top = 0;
        /// <summary>
        /// Top and Left are snapshots taken at first access, just like Width and Height.
        /// </summary>
        private System.Nullable<float> _value_Top;

        /// <summary>
        /// Attempts to get cached <see cref="Top"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Top"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Top"/> was found.</returns>
        public bool TryGetTop(out System.Nullable<float> value)
        {
            if (_state_Top == 0)
            {
                try
                {
                    _value_Top = WindowDefinition.Top(_element);
                    _state_Top = _value_Top is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Top = 2;
                }
                catch (System.Exception)
                {
                    _state_Top = 2;
                }
            }
            value = _value_Top;
            return _state_Top == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Top"/>.
        /// </summary>
        public System.Nullable<float> Top
        {
            get
            {
                TryGetTop(out System.Nullable<float> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="Left"/>.
        /// </summary>
        private byte _state_Left = 0;
        private System.Nullable<float> _value_Left;

        /// <summary>
        /// Attempts to get cached <see cref="Left"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="Left"/> value, when found.</param>
        /// <returns>Whether cached <see cref="Left"/> was found.</returns>
        public bool TryGetLeft(out System.Nullable<float> value)
        {
            if (_state_Left == 0)
            {
                try
                {
                    _value_Left = WindowDefinition.Left(_element);
                    _state_Left = _value_Left is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Left = 2;
                }
                catch (System.Exception)
                {
                    _state_Left = 2;
                }
            }
            value = _value_Left;
            return _state_Left == 1;
        }

        /// <summary>
        /// Gets the cached <see cref="Left"/>.
        /// </summary>
        public System.Nullable<float> Left
        {
            get
            {
                TryGetLeft(out System.Nullable<float> resultValue);
                return resultValue;
            }
        }

        /// <summary>
        /// Lazy backing field for <see cref="View"/>.
        /// </summary>
        private byte _state_View = 0;
        /// <summary>
        /// Holds the raw interop View object, which is reachable only through TryGetView; the View
        /// property below returns a CachedView wrapper instead.
        /// </summary>
        private Microsoft.Office.Interop.PowerPoint.View _value_View;

        /// <summary>
        /// Attempts to get cached <see cref="View"/>.
        /// </summary>
        /// <param name="value">Cached <see cref="View"/> value, when found.</param>
        /// <returns>Whether cached <see cref="View"/> was found.</returns>
        public bool TryGetView(out Microsoft.Office.Interop.PowerPoint.View value)
        {
            if (_state_View == 0)
            {
                try
                {
                    _value_View = WindowDefinition.View(_element);
                    // The interop View is a reference type, so a null return from
                    // WindowDefinition.View marks the view as not found.
                    _state_View = _value_View is null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_View = 2;
                }
                catch (System.Exception)
                {
                    _state_View = 2;
                }
            }
            // Once found, the same raw interop object is returned on every call, not a new
            // wrapper.
            value = _value_View;
            return _state_View == 1;
        }

        /// <summary>
        /// Lazy backing field for <see cref="View"/>.
        /// </summary>
        private bool _cacheBuilt_View;
        /// <summary>
        /// Holds the single CachedView built from the interop view, or null when the view could not
        /// be read; every call to View returns this same instance.
        /// </summary>
        private CachedView _cache_View;

        /// <summary>
        /// Gets the cached <see cref="View"/> cache.
        /// </summary>
        public ICachedView View
        {
            get
            {
                if (!_cacheBuilt_View)
                {
                    // The flag is set before the lookup so that a failed or null view is not
                    // retried on later calls; the getter then keeps returning null.
                    _cacheBuilt_View = true;
                    // The extra null check guards the constructor call, although a true return
                    // from TryGetView already implies a non-null element.
                    if (TryGetView(out Microsoft.Office.Interop.PowerPoint.View element)
                        && element is not null)
                    {
                        // Built once and reused, so callers that read View repeatedly share one
                        // CachedView and whatever it holds.
                        _cache_View = new CachedView(element);
                    }
                }
                // Null means the window's view was unavailable, so callers must check before using
                // it.
                return _cache_View;
            }
        }
    }

    namespace Querying
    {
        /// <summary>
        /// References the application object for the current session.
        /// </summary>
        public class ApplicationWhere : BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode
        {
            /// <summary>
            /// Predicate applied to the application version.
            /// </summary>
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Version { get; set; }

            /// <summary>
            /// Additional predicate set applied to child <see cref="ExtractedPresentationRef"/> objects for the returned item.
            /// </summary>
            public ExtractedPresentationRefWhere ActivePresentation { get; set; }

            /// <summary>
            /// Additional predicate set applied to child <see cref="ExtractedPresentationRef"/> objects for the returned item.
            /// </summary>
            public ExtractedPresentationRefWhere Presentations { get; set; }

            /// <summary>
            /// When multiple queries provided, logical conjunction union is used. (logical or)
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$or")]
            public ApplicationWhere[] Or { get; set; }
            /// <summary>
            /// When multiple queries provided, logical conjunction intersection is used. (logical and)
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$and")]
            public ApplicationWhere[] And { get; set; }
            /// <summary>
            /// Right results are negated to get results.
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$not")]
            public ApplicationWhere Not { get; set; }

            /// <summary>
            /// Unexpected JSON properties encountered during deserialization.
            /// </summary>
            [Newtonsoft.Json.JsonExtensionData]
            public System.Collections.Generic.Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

            /// <summary>
            /// Explicit IQueryNode implementation that lists the nested query nodes with path
            /// labels, in the order activePresentation, presentations, $or entries, $and entries,
            /// then $not; Version is a predicate rather than a node, so it is not listed.
            /// </summary>
            System.Collections.Generic.IEnumerable<(string, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode)> BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode.GetChildren()
            {
                // Null children are skipped, so a filter with no child filters or operators yields
                // nothing.
                if (ActivePresentation is not null) { yield return ("activePresentation", ActivePresentation); }
                if (Presentations is not null) { yield return ("presentations", Presentations); }
                // Labels keep the original array position, so Or = [a, null, b] yields $or[0] and
                // $or[2] with no $or[1].
                if (Or is not null) { for (int i = 0; i < Or.Length; i++) { if (Or[i] is not null) { yield return ($"$or[{i}]", Or[i]); } } }
                if (And is not null) { for (int i = 0; i < And.Length; i++) { if (And[i] is not null) { yield return ($"$and[{i}]", And[i]); } } }
                if (Not is not null) { yield return ($"$not", Not); }
            }
        }

        /// <summary>
        /// Immutable evaluated form of ApplicationWhere, built by From; it holds compiled
        /// predicates and compiled child filters, and Matches works only on these compiled parts.
        /// </summary>
        public sealed class CompiledApplicationWhere
        {
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _version;
            private readonly CompiledExtractedPresentationRefWhere _activePresentation;
            private readonly CompiledExtractedPresentationRefWhere _presentations;
            private readonly CompiledApplicationWhere[] _or;
            private readonly CompiledApplicationWhere[] _and;
            private readonly CompiledApplicationWhere _not;

            /// <summary>
            /// Private, so instances come only from From, which fills every field and uses null for
            /// any part the filter left out.
            /// </summary>
            private CompiledApplicationWhere(BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate version, CompiledExtractedPresentationRefWhere activePresentation, CompiledExtractedPresentationRefWhere presentations, CompiledApplicationWhere[] or, CompiledApplicationWhere[] and, CompiledApplicationWhere not)
            {
                _version = version;
                _activePresentation = activePresentation;
                _presentations = presentations;
                _or = or;
                _and = and;
                _not = not;
            }

            public static CompiledApplicationWhere From(ApplicationWhere where)
            {
                // A missing filter compiles to null, which the match methods treat as no
                // constraint; this also lets the recursive calls for $or, $and and $not pass null
                // entries through.
                if (where is null) { return null; }
                // Only a set Version is compiled into a CompiledStringPredicate; a null Version
                // stays null, and Matches then skips the version test.
                var version = where.Version is null ? null : new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.Version);
                var activePresentation = CompiledExtractedPresentationRefWhere.From(where.ActivePresentation);
                var presentations = CompiledExtractedPresentationRefWhere.From(where.Presentations);
                // Array.ConvertAll keeps length and positions, so a null entry in Or or And
                // becomes a null compiled entry that the match methods skip.
                return new CompiledApplicationWhere(
                    version,
                    activePresentation,
                    presentations,
                    where.Or is null ? null : System.Array.ConvertAll(where.Or, w => From(w)),
                    where.And is null ? null : System.Array.ConvertAll(where.And, w => From(w)),
                    From(where.Not)
                );
            }

            /// <summary>
            /// Checks only the positional part of the filter: it walks $or and $and recursively and
            /// ignores Version, child filters and $not, so a filter without $or or $and accepts
            /// every index. A parent filter calls it with an item's position while scanning a
            /// collection, as Matches here does for presentations.
            /// </summary>
            public bool MatchesIndex(int index)
            {
                if (_or is not null)
                {
                    bool anyMatch = false;
                    foreach (var subWhere in _or)
                    {
                        if (subWhere is null) { continue; }
                        if (subWhere.MatchesIndex(index))
                        {
                            anyMatch = true;
                            break;
                        }
                    }
                    // An $or whose entries are all null, or an empty $or array, leaves anyMatch
                    // false and rejects the index; for example, $or: [] fails every index.
                    if (!anyMatch) { return false; }
                }
                // $and passes when every non-null entry accepts the index, so an empty $and array
                // accepts it.
                if (_and is not null)
                {
                    foreach (var subWhere in _and)
                    {
                        if (subWhere is null) { continue; }
                        if (!subWhere.MatchesIndex(index)) { return false; }
                    }
                }
                return true;
            }

            /// <summary>
            /// Evaluates in a fixed order and stops at the first failure: version,
            /// activePresentation, presentations, then $or, $and and $not. Each cache property is
            /// read only when the matching part of the filter is set.
            /// </summary>
            public bool Matches(ICachedApplication cache)
            {
                // The version string from the cache, possibly null, goes straight to the compiled
                // predicate, which decides how null is treated.
                if (_version is not null && !_version.Matches(cache.Version))
                {
                    return false;
                }
                if (_activePresentation is not null)
                {
                    var activePresentationRes = cache.ActivePresentation;
                    // A set activePresentation filter cannot match an absent presentation, so a
                    // null cache result rejects the application.
                    if (activePresentationRes is null) { return false; }
                    if (!_activePresentation.Matches(activePresentationRes))
                    {
                        return false;
                    }
                }
                if (_presentations is not null)
                {
                    var presentationsRes = cache.Presentations;
                    // A missing presentations collection fails the match in the same way; an empty
                    // collection fails too, because anyMatch stays false.
                    if (presentationsRes is null) { return false; }
                    bool anyMatch = false;
                    int index = 0;
                    // Existential test: the application matches if at least one presentation
                    // passes both the positional check and the property check.
                    foreach (var item in presentationsRes)
                    {
                        // MatchesIndex runs before Matches, so a position the filter rejects never
                        // triggers property reads on that item.
                        if (item is not null && _presentations.MatchesIndex(index) && _presentations.Matches(item))
                        {
                            anyMatch = true; break;
                        }
                        // The index advances for null items too, so it always equals the item's
                        // position; in [null, p], item p is tested at index 1.
                        index++;
                    }
                    if (!anyMatch) { return false; }
                }
                // $or is evaluated against the whole application, not a child, and needs at least
                // one non-null entry that matches.
                if (_or is not null)
                {
                    bool anyMatch = false;
                    foreach (var subWhere in _or)
                    {
                        if (subWhere is null) { continue; }
                        if (subWhere.Matches(cache))
                        {
                            anyMatch = true;
                            break;
                        }
                    }
                    if (!anyMatch) { return false; }
                }
                if (_and is not null)
                {
                    foreach (var subWhere in _and)
                    {
                        if (subWhere is null) { continue; }
                        if (!subWhere.Matches(cache)) { return false; }
                    }
                }
                // $not is tested last and rejects the application when its filter matches; for
                // example, $not with only a version predicate keeps just the applications whose
                // version fails that predicate.
                if (_not is not null && _not.Matches(cache))
                {
                    return false;
                }
                // Reaching this point means no set part failed, so a filter with every part left
                // null matches any application.
                return true;
            }
        }

        /// <summary>
        /// Describes the set of properties for a bullet format element.
        /// </summary>
        public class BulletFormatWhere : BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode
        {
            /// <summary>
            /// Type, CharacterString and Style are matched as strings, with Type and Style compared
            /// against enum names; the other properties use typed int, float or bool predicates.
            /// </summary>
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Type { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate Character { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate CharacterString { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate RelativeSize { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate UseTextColor { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate UseTextFont { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate StartValue { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate Number { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Style { get; set; }
            public BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate Visible { get; set; }
            public FontWhere Font { get; set; }

            /// <summary>
            /// When multiple queries provided, logical conjunction union is used. (logical or)
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$or")]
            public BulletFormatWhere[] Or { get; set; }
            /// <summary>
            /// When multiple queries provided, logical conjunction intersection is used. (logical and)
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$and")]
            public BulletFormatWhere[] And { get; set; }
            /// <summary>
            /// Right results are negated to get results.
            /// </summary>
            [Newtonsoft.Json.JsonProperty("$not")]
            public BulletFormatWhere Not { get; set; }

            /// <summary>
            /// Unexpected JSON properties encountered during deserialization.
            /// </summary>
            [Newtonsoft.Json.JsonExtensionData]
            public System.Collections.Generic.Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

            /// <summary>
            /// Font is the only child node, so GetChildren lists font and then the logical operator
            /// entries with their array positions; the scalar predicates are leaves and are not
            /// listed.
            /// </summary>
            System.Collections.Generic.IEnumerable<(string, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode)> BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode.GetChildren()
            {
                if (Font is not null) { yield return ("font", Font); }
                if (Or is not null) { for (int i = 0; i < Or.Length; i++) { if (Or[i] is not null) { yield return ($"$or[{i}]", Or[i]); } } }
                if (And is not null) { for (int i = 0; i < And.Length; i++) { if (And[i] is not null) { yield return ($"$and[{i}]", And[i]); } } }
                if (Not is not null) { yield return ($"$not", Not); }
            }
        }

        /// <summary>
        /// Compiled counterpart of BulletFormatWhere, evaluated by Matches against an
        /// ICachedBulletFormat.
        /// </summary>
        public sealed class CompiledBulletFormatWhere
        {
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _type;
            /// <summary>
            /// Int, float and bool predicates are stored as given rather than wrapped in a compiled
            /// type; only the string predicates and the Font filter get compiled forms.
            /// </summary>
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate _character;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _characterString;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate _relativeSize;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _useTextColor;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _useTextFont;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate _startValue;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate _number;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _style;
            private readonly BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _visible;
            private readonly CompiledFontWhere _font;
            private readonly CompiledBulletFormatWhere[] _or;
            private readonly CompiledBulletFormatWhere[] _and;
            private readonly CompiledBulletFormatWhere _not;

            private CompiledBulletFormatWhere(BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate type, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate character, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate characterString, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate relativeSize, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate useTextColor, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate useTextFont, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate startValue, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.IntPredicate number, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate style, BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate visible, CompiledFontWhere font, CompiledBulletFormatWhere[] or, CompiledBulletFormatWhere[] and, CompiledBulletFormatWhere not)
            {
                _type = type;
                _character = character;
                _characterString = characterString;
                _relativeSize = relativeSize;
                _useTextColor = useTextColor;
                _useTextFont = useTextFont;
                _startValue = startValue;
                _number = number;
                _style = style;
                _visible = visible;
                _font = font;
                _or = or;
                _and = and;
                _not = not;
            }

            /// <summary>
            /// Null handling matches CompiledApplicationWhere.From: a null filter yields null, and
            /// null entries in Or and And stay null.
            /// </summary>
            public static CompiledBulletFormatWhere From(BulletFormatWhere where)
            {
                if (where is null) { return null; }
                var type = where.Type is null ? null : new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.Type);
                // Taken directly from the filter, so this compiled object refers to the same
                // predicate object as the BulletFormatWhere it came from.
                var character = where.Character;
                var characterString = where.CharacterString is null ? null : new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.CharacterString);
                var relativeSize = where.RelativeSize;
                var useTextColor = where.UseTextColor;
                var useTextFont = where.UseTextFont;
                var startValue = where.StartValue;
                var number = where.Number;
                var style = where.Style is null ? null : new BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate(where.Style);
                var visible = where.Visible;
                // A null Font filter compiles to null, which Matches treats as no font constraint.
                var font = CompiledFontWhere.From(where.Font);
                return new CompiledBulletFormatWhere(
                    type,
                    character,
                    characterString,
                    relativeSize,
                    useTextColor,
                    useTextFont,
                    startValue,
                    number,
                    style,
                    visible,
                    font,
                    where.Or is null ? null : System.Array.ConvertAll(where.Or, w => From(w)),
                    where.And is null ? null : System.Array.ConvertAll(where.And, w => From(w)),
                    From(where.Not)
                );
            }

            /// <summary>
            /// Same positional logic as CompiledApplicationWhere.MatchesIndex: only $or and $and
            /// are walked, and an $or with no matching non-null entry rejects the index.
            /// </summary>
            public bool MatchesIndex(int index)
            {
                if (_or is not null)
                {
                    bool anyMatch = false;
                    foreach (var subWhere in _or)
                    {
                        if (subWhere is null) { continue; }
                        if (subWhere.MatchesIndex(index))
                        {
                            anyMatch = true;
                            break;
                        }
                    }
                    if (!anyMatch) { return false; }
                }
                if (_and is not null)
                {
                    foreach (var subWhere in _and)
                    {
                        if (subWhere is null) { continue; }
                        if (!subWhere.MatchesIndex(index)) { return false; }
                    }
                }
                return true;
            }

            /// <summary>
            /// Checks the ten scalar predicates first, then the font child, then $or, $and and
            /// $not, returning false at the first failure.
            /// </summary>
            public bool Matches(ICachedBulletFormat cache)
            {
                // The bullet type is compared by enum name: when cache.Type holds a BulletType,
                // its ToString() result is passed; otherwise null is passed and the string
                // predicate decides.
                if (_type is not null && !_type.Matches(cache.Type is BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.BulletType val_type ? val_type.ToString() : null))
                {
                    return false;
                }
                // Typed predicates receive the cache value as it is; the predicate decides how a
                // missing value is judged.
                if (_character is not null && !_character.Matches(cache.Character))
                {
                    return false;
                }
                if (_characterString is not null && !_characterString.Matches(cache.CharacterString))
                {
                    return false;
                }
                if (_relativeSize is not null && !_relativeSize.Matches(cache.RelativeSize))
                {
                    return false;
                }
                if (_useTextColor is not null && !_useTextColor.Matches(cache.UseTextColor))
                {
                    return false;
                }
                if (_useTextFont is not null && !_useTextFont.Matches(cache.UseTextFont))
                {
                    return false;
                }
                if (_startValue is not null && !_startValue.Matches(cache.StartValue))
                {
                    return false;
                }
                if (_number is not null && !_number.Matches(cache.Number))
                {
                    return false;
                }
                // Style is handled like Type, using the NumberedBulletStyle name or null.
                if (_style is not null && !_style.Matches(cache.Style is BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.NumberedBulletStyle val_style ? val_style.ToString() : null))
                {
                    return false;
                }
                if (_visible is not null && !_visible.Matches(cache.Visible))
                {
                    return false;
                }
                if (_font is not null)
                {
                    var fontRes = cache.Font;
                    // A set Font filter with no font on the cache rejects the bullet format, the
                    // same rule the application filter applies to its child objects.
                    if (fontRes is null) { return false; }
                    if (!_font.Matches(fontRes))
                    {
                        return false;
                    }
                }
                if (_or is not null)
                {
                    bool anyMatch = false;
                    foreach (var subWhere in _or)
                    {
                        if (subWhere is null) { continue; }
                        if (subWhere.Matches(cache))
                        {
                            anyMatch = true;
                            break;
                        }
                    }
                    if (!anyMatch) { return false; }
                }
                if (_and is not null)
                {
                    foreach (var subWhere in _and)
                    {
                        if (subWhere is null) { continue; }
                        if (!subWhere.Matches(cache)) { return false; }
                    }
                }
                // $not rejects the bullet format when the negated filter matches it; a null $not
                // adds no constraint.
                if (_not is not null && _not.Matches(cache))
                {
                    return false;
                }
                // No set part failed, so a filter with every part left null matches any bullet
                // format.
                return true;
            }
        }
    }
}

/*
 * Defines a query over slide show views that JSON is deserialized into, and a compiled form that
 * evaluates it against cached view data. Newtonsoft.Json fills SlideShowViewWhere, mapping "$or",
 * "$and" and "$not" to nested instances and keeping unrecognized keys in UnknownProperties.
 * GetChildren exposes the nested clauses with path labels for code that walks the query tree.
 * CompiledSlideShowViewWhere.From converts a query once, recursively, and Matches then tests an
 * ICachedSlideShowView against every set property and all logical clauses together.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    using System;
    using System.Collections.Generic;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

    /// <summary>
    /// Provides access to onscreen slide show.
    /// </summary>
    public class SlideShowViewWhere : IQueryNode
    {
        /// <summary>
        /// If from slideshow property
        /// </summary>
        public StringPredicate State { get; set; }

        /// <summary>
        /// slide show position
        /// </summary>
        /// <example>1, {"$gt": 1, "$lt": 100}, {"$in": [1, 2, 3]}</example>
        public IntPredicate CurrentShowPosition { get; set; }

        /// <summary>
        /// Active slide identifier
        /// </summary>
        /// <example>1, {"$gt": 1, "$lt": 100}, {"$in": [1, 2, 3]}</example>
        public IntPredicate ActiveSlideId { get; set; }

        /// <summary>
        /// Zoom percentage
        /// </summary>
        /// <example>1, {"$gt": 1, "$lt": 100}, {"$in": [1, 2, 3]}</example>
        public IntPredicate Zoom { get; set; }

        /// <summary>
        /// Slideshow name
        /// </summary>
        /// <example>"Test.ppt", {"$contains": "e.p"}, {"$in": ["Test.ppt", "Test.pptx"]}</example>
        public StringPredicate SlideShowName { get; set; }

        /// <summary>
        /// Media controls visible
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate MediaControlsVisible { get; set; }

        /// <summary>
        /// logical OR composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$or")]
        public SlideShowViewWhere[] Or { get; set; }

        /// <summary>
        /// logical AND composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$and")]
        public SlideShowViewWhere[] And { get; set; }

        /// <summary>
        /// logical NOT composition
        /// </summary>
        /// <example>{"property": "value"}</example>
        [JsonProperty("$not")]
        public SlideShowViewWhere Not { get; set; }

        /// <summary>
        /// Properties not recognized by this object model version.
        /// Used for forward compatibility with newer query syntax.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields nested clauses in the order $or, $and, $not, with labels built from the original
        /// array positions. Null entries are skipped but still counted, so Or = [a, null, b] yields
        /// "$or[0]" and "$or[2]". Property predicates such as Zoom are not yielded.
        /// </summary>
        System.Collections.Generic.IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (this.Or is not null)
            {
                for (int __i = 0; __i < this.Or.Length; __i++)
                {
                    if (this.Or[__i] is not null) { yield return ($"$or[{__i}]", (IQueryNode)this.Or[__i]); }
                }
            }
            if (this.And is not null)
            {
                for (int __i = 0; __i < this.And.Length; __i++)
                {
                    if (this.And[__i] is not null) { yield return ($"$and[{__i}]", (IQueryNode)this.And[__i]); }
                }
            }
            if (this.Not is not null) { yield return ("$not", (IQueryNode)this.Not); }
        }
    }

    /// <summary>
    /// Built only through From, since the constructor is private, and never changed afterwards. Any
    /// null field means that condition is not applied.
    /// </summary>
    public sealed class CompiledSlideShowViewWhere
    {
        /// <summary>
        /// Only the two string fields are wrapped in CompiledStringPredicate; the int and bool
        /// predicates are stored exactly as deserialized.
        /// </summary>
        private readonly CompiledStringPredicate _state;
        private readonly IntPredicate _currentShowPosition;
        private readonly IntPredicate _activeSlideId;
        private readonly IntPredicate _zoom;
        private readonly CompiledStringPredicate _slideShowName;
        private readonly BoolPredicate _mediaControlsVisible;
        private readonly CompiledSlideShowViewWhere[] _or;
        private readonly CompiledSlideShowViewWhere[] _and;
        private readonly CompiledSlideShowViewWhere _not;

        private CompiledSlideShowViewWhere(
            CompiledStringPredicate state,
            IntPredicate currentShowPosition,
            IntPredicate activeSlideId,
            IntPredicate zoom,
            CompiledStringPredicate slideShowName,
            BoolPredicate mediaControlsVisible,
            CompiledSlideShowViewWhere[] or,
            CompiledSlideShowViewWhere[] and,
            CompiledSlideShowViewWhere not)
        {
            _state = state;
            _currentShowPosition = currentShowPosition;
            _activeSlideId = activeSlideId;
            _zoom = zoom;
            _slideShowName = slideShowName;
            _mediaControlsVisible = mediaControlsVisible;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null input returns null, which lets an absent $not become a null _not through the
        /// recursive call. Array.ConvertAll keeps the array length and turns null entries into
        /// null, and the match loops skip those entries.
        /// </summary>
        public static CompiledSlideShowViewWhere From(SlideShowViewWhere where)
        {
            if (where is null) return null;

            return new CompiledSlideShowViewWhere(
                where.State is not null ? new CompiledStringPredicate(where.State) : null,
                where.CurrentShowPosition,
                where.ActiveSlideId,
                where.Zoom,
                where.SlideShowName is not null ? new CompiledStringPredicate(where.SlideShowName) : null,
                where.MediaControlsVisible,
                where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not)
            );
        }

        /// <summary>
        /// The index is passed down unchanged and no property is tested against it, and $not is not
        /// consulted. A clause with neither $or nor $and returns true, so false comes only from an
        /// $or array that is empty or holds only nulls at some reachable level.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or is not null)
            {
                var anyMatched = false;
                foreach (var clause in _or)
                {
                    if (clause is not null && clause.MatchesIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }
                if (!anyMatched) return false;
            }
            if (_and is not null)
            {
                foreach (var clause in _and)
                {
                    if (clause is not null && !clause.MatchesIndex(index)) return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Property checks run in declaration order and the first failure returns false. A null
        /// cache throws as soon as any property predicate is set, because cache is dereferenced
        /// without a check.
        /// </summary>
        public bool Matches(ICachedSlideShowView cache)
        {
            // The state is compared as its ToString text, so the query must use that spelling; a
            // null state passes null to the predicate.
            if (_state is not null
                && !_state.Matches(cache.State?.ToString()))
                return false;
            if (_currentShowPosition is not null
                && !_currentShowPosition.Matches(cache.CurrentShowPosition))
                return false;
            if (_activeSlideId is not null
                && !_activeSlideId.Matches(cache.ActiveSlideId))
                return false;
            if (_zoom is not null
                && !_zoom.Matches(cache.Zoom))
                return false;
            if (_slideShowName is not null
                && !_slideShowName.Matches(cache.SlideShowName))
                return false;
            if (_mediaControlsVisible is not null
                && !_mediaControlsVisible.Matches(cache.MediaControlsVisible))
                return false;

            // At least one non-null clause must match. An empty array, or one like [null], finds
            // no match and rejects the view.
            if (_or is not null)
            {
                var anyMatched = false;
                foreach (var clause in _or)
                {
                    if (clause is not null && clause.Matches(cache))
                    {
                        anyMatched = true;
                        break;
                    }
                }
                if (!anyMatched) return false;
            }
            // Every non-null clause must match. Null entries are ignored, so an empty array
            // passes.
            if (_and is not null)
            {
                foreach (var clause in _and)
                {
                    if (clause is not null && !clause.Matches(cache)) return false;
                }
            }
            // Rejects when the negated clause matches. Together with the property checks and the
            // $or and $and blocks above, all conditions at one level are combined as a logical
            // AND.
            if (_not is not null && _not.Matches(cache)) return false;
            return true;
        }

    }
}

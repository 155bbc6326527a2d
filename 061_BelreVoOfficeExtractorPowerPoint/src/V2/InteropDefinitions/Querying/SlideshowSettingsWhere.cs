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
    /// Query specification for SlideShowSettings objects.
    /// Each property defines search criteria for that property.
    /// Use $or, $and, $not for complex queries.
    /// </summary>
    /// <remarks>
    /// String fields use StringPredicate which supports two forms:
    /// <para>Shorthand: <c>"ShowType": "kiosk"</c> - exact match</para>
    /// <para>Structured: <c>"ShowType": {"$contains": "talk"}</c> - operators like $eq, $contains</para>
    /// <para>Numeric fields support range predicates: $lt, $gt, $lte, $gte</para>
    /// </remarks>
    public class SlideShowSettingsWhere : IQueryNode
    {
        /// <summary>
        /// SlideShowType enum value.
        /// Values: Presenter, Browse, Kiosk.
        /// </summary>
        /// <example>"full-screen", {"$contains": "std"}, {"$in": ["full-screen", "windowed"]}</example>
        public StringPredicate ShowType { get; set; }

        /// <summary>
        /// Show with animation
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate ShowWithAnimation { get; set; }

        /// <summary>
        /// Show with narration
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate ShowWithNarration { get; set; }

        /// <summary>
        /// Loop until stopped
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate LoopUntilStopped { get; set; }

        /// <summary>
        /// Starting slide index
        /// </summary>
        /// <example>1, {"$gt": 1, "$lt": 100}, {"$in": [1, 2, 3]}</example>
        public IntPredicate StartingSlide { get; set; }

        /// <summary>
        /// Ending slide index
        /// </summary>
        /// <example>1, {"$gt": 1, "$lt": 100}, {"$in": [1, 2, 3]}</example>
        public IntPredicate EndingSlide { get; set; }

        /// <summary>
        /// Advance mode
        /// </summary>
        /// <example>"manual", {"$contains": "ual"}, {"$in": ["manual", "timed"]}</example>
        public StringPredicate AdvanceMode { get; set; }

        /// <summary>
        /// slide range
        /// </summary>
        /// <example>"all", {"$contains": "ll"}, {"$in": ["all", "custom"]}</example>
        public StringPredicate RangeType { get; set; }

        /// <summary>
        /// logical OR composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$or")]
        public SlideShowSettingsWhere[] Or { get; set; }

        /// <summary>
        /// logical AND composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$and")]
        public SlideShowSettingsWhere[] And { get; set; }

        /// <summary>
        /// logical NOT composition
        /// </summary>
        /// <example>{"property": "value"}</example>
        [JsonProperty("$not")]
        public SlideShowSettingsWhere Not { get; set; }

        /// <summary>
        /// Properties not recognized by this object model version.
        /// Used for forward compatibility with newer query syntax.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields each non-null nested clause with a path label such as "$or[2]", "$and[0]" or
        /// "$not". The index is the clause's position in the original array, so skipped null
        /// entries leave gaps in the numbering rather than shifting later labels.
        /// </summary>
        System.Collections.Generic.IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (this.Or is not null)
            {
                for (int __i = 0; __i < this.Or.Length; __i++)
                {
                    // Null array entries are skipped, so a JSON array like [null, {...}] reports
                    // only "$or[1]".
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
            // $not is a single clause, so its label carries no index.
            if (this.Not is not null) { yield return ("$not", (IQueryNode)this.Not); }
        }
    }

    /// <summary>
    /// Ready-to-run form of SlideShowSettingsWhere. It is built once by From and then evaluated
    /// many times. String predicates are wrapped in CompiledStringPredicate once here rather than
    /// on every match. Bool and int predicates are kept as the same instances the caller supplied.
    /// </summary>
    public sealed class CompiledSlideShowSettingsWhere
    {
        private readonly CompiledStringPredicate _showType;
        private readonly BoolPredicate _showWithAnimation;
        private readonly BoolPredicate _showWithNarration;
        private readonly BoolPredicate _loopUntilStopped;
        private readonly IntPredicate _startingSlide;
        private readonly IntPredicate _endingSlide;
        private readonly CompiledStringPredicate _advanceMode;
        private readonly CompiledStringPredicate _rangeType;
        private readonly CompiledSlideShowSettingsWhere[] _or;
        private readonly CompiledSlideShowSettingsWhere[] _and;
        private readonly CompiledSlideShowSettingsWhere _not;

        /// <summary>
        /// Private so that instances come only from From, which guarantees each string field is
        /// either null or already compiled.
        /// </summary>
        private CompiledSlideShowSettingsWhere(
            CompiledStringPredicate showType,
            BoolPredicate showWithAnimation,
            BoolPredicate showWithNarration,
            BoolPredicate loopUntilStopped,
            IntPredicate startingSlide,
            IntPredicate endingSlide,
            CompiledStringPredicate advanceMode,
            CompiledStringPredicate rangeType,
            CompiledSlideShowSettingsWhere[] or,
            CompiledSlideShowSettingsWhere[] and,
            CompiledSlideShowSettingsWhere not)
        {
            _showType = showType;
            _showWithAnimation = showWithAnimation;
            _showWithNarration = showWithNarration;
            _loopUntilStopped = loopUntilStopped;
            _startingSlide = startingSlide;
            _endingSlide = endingSlide;
            _advanceMode = advanceMode;
            _rangeType = rangeType;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null filter compiles to null rather than to a match-all object, so callers must treat
        /// a null result as "no filter". Null entries inside $or or $and stay null in the compiled
        /// arrays; Matches and MatchesIndex skip them.
        /// </summary>
        public static CompiledSlideShowSettingsWhere From(SlideShowSettingsWhere where)
        {
            if (where is null) return null;

            // Argument order must follow the constructor's parameter order. Several neighbouring
            // parameters share a type, so swapping two of them still compiles and silently tests
            // the wrong field.
            return new CompiledSlideShowSettingsWhere(
                where.ShowType is not null ? new CompiledStringPredicate(where.ShowType) : null,
                where.ShowWithAnimation,
                where.ShowWithNarration,
                where.LoopUntilStopped,
                where.StartingSlide,
                where.EndingSlide,
                where.AdvanceMode is not null ? new CompiledStringPredicate(where.AdvanceMode) : null,
                where.RangeType is not null ? new CompiledStringPredicate(where.RangeType) : null,
                where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not)
            );
        }

        /// <summary>
        /// Checks only the $or and $and composition against an index. The field predicates are not
        /// consulted here, so a filter with no $or or $and accepts every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or is not null)
            {
                // An empty $or array, or one holding only nulls, leaves this false and rejects the
                // index.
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
                    // Null $and entries count as passing, so an $and made only of nulls accepts.
                    if (clause is not null && !clause.MatchesIndex(index)) return false;
                }
            }
            return true;
        }

        /// <summary>
        /// All conditions must hold: every set field, at least one $or clause, every $and clause,
        /// and not the $not clause. Fields are tested first and each failure returns at once, so
        /// later predicates and nested clauses are never evaluated for a value that already failed.
        /// </summary>
        public bool Matches(ICachedSlideShowSettings cache)
        {
            // The enum value is turned into its name before string matching, so filters compare
            // against enum names. A missing cached value becomes null, and the predicate decides
            // whether null matches.
            if (_showType is not null
                && !_showType.Matches(cache.ShowType?.ToString()))
                return false;
            if (_showWithAnimation is not null
                && !_showWithAnimation.Matches(cache.ShowWithAnimation))
                return false;
            if (_showWithNarration is not null
                && !_showWithNarration.Matches(cache.ShowWithNarration))
                return false;
            if (_loopUntilStopped is not null
                && !_loopUntilStopped.Matches(cache.LoopUntilStopped))
                return false;
            // StartingSlide and EndingSlide are tested independently. Nothing here requires the
            // starting slide to come before the ending slide.
            if (_startingSlide is not null
                && !_startingSlide.Matches(cache.StartingSlide))
                return false;
            if (_endingSlide is not null
                && !_endingSlide.Matches(cache.EndingSlide))
                return false;
            if (_advanceMode is not null
                && !_advanceMode.Matches(cache.AdvanceMode?.ToString()))
                return false;
            if (_rangeType is not null
                && !_rangeType.Matches(cache.RangeType?.ToString()))
                return false;

            if (_or is not null)
            {
                // As in MatchesIndex, an empty or all-null $or fails the whole filter instead of
                // being ignored.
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
            if (_and is not null)
            {
                foreach (var clause in _and)
                {
                    if (clause is not null && !clause.Matches(cache)) return false;
                }
            }
            // Negates a whole nested filter. A $not that itself holds an empty $or never matches,
            // so this check never rejects.
            if (_not is not null && _not.Matches(cache)) return false;
            return true;
        }

    }
}

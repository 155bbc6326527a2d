namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    using System;
    using System.Collections.Generic;

    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;

    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

    /// <summary>
    /// Describes the onscreen slide show window.
    /// </summary>
    public class SlideShowWindowWhere : IQueryNode
    {
        /// <summary>
        /// Returns True if the Window is currently the active window.  You can set this property to give focus to the specified window. However, if the window is minimized, setting the Application that owns the window will restore the window to its former size.
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate Active { get; set; }

        /// <summary>
        /// Specifies whether the application is in full-screen view.
        /// </summary>
        /// <example>true, false, {"$in": [true, false]}</example>
        public BoolPredicate IsFullScreen { get; set; }

        /// <summary>
        /// Specifies the width, in points, of the presentation window.
        /// </summary>
        /// <example>1.0, {"$lt": 10.0, "$gt": 1.0}, {"$in": [1.0, 2.5, 5.0]}</example>
        public FloatPredicate Width { get; set; }

        /// <summary>
        /// Specifies the height, in points, of the presentation window
        /// </summary>
        /// <example>1.0, {"$lt": 10.0, "$gt": 1.0}, {"$in": [1.0, 2.5, 5.0]}</example>
        public FloatPredicate Height { get; set; }

        /// <summary>
        /// Specifies the distance, in points, between the top of the screen and the top edge of the presentation window.
        /// </summary>
        /// <example>1.0, {"$lt": 10.0, "$gt": 1.0}, {"$in": [1.0, 2.5, 5.0]}</example>
        public FloatPredicate Top { get; set; }

        /// <summary>
        /// Specifies the distance, in points, between the left edge of the screen and the left edge of the presentation window.
        /// </summary>
        /// <example>1.0, {"$lt": 10.0, "$gt": 1.0}, {"$in": [1.0, 2.5, 5.0]}</example>
        public FloatPredicate Left { get; set; }

        /// <summary>
        /// nested query
        /// </summary>
        /// <example>{"property": "value"}</example>
        public SlideShowViewWhere View { get; set; }

        /// <summary>
        /// logical OR composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$or")]
        public SlideShowWindowWhere[] Or { get; set; }

        /// <summary>
        /// logical AND composition
        /// </summary>
        /// <example>[{"property": "value"}, {"other": "value"}]</example>
        [JsonProperty("$and")]
        public SlideShowWindowWhere[] And { get; set; }

        /// <summary>
        /// logical NOT composition
        /// </summary>
        /// <example>{"property": "value"}</example>
        [JsonProperty("$not")]
        public SlideShowWindowWhere Not { get; set; }

        /// <summary>
        /// Properties not recognized by this object model version.
        /// Used for forward compatibility with newer query syntax.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// The nested View filter is yielded first under the label "view", ahead of the $or, $and
        /// and $not clauses, so consumers see child paths in that order.
        /// </summary>
        System.Collections.Generic.IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            // The view child is typed as SlideShowViewWhere, so walking below it uses that class's
            // own labels.
            if (this.View is not null) { yield return ($"view", (IQueryNode)this.View); }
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
    /// Compiled form of SlideShowWindowWhere. No string fields exist here, so the bool and float
    /// predicates are stored as given. The nested View filter is compiled through
    /// CompiledSlideShowViewWhere.From.
    /// </summary>
    public sealed class CompiledSlideShowWindowWhere
    {
        private readonly BoolPredicate _active;
        private readonly BoolPredicate _isFullScreen;
        private readonly FloatPredicate _width;
        private readonly FloatPredicate _height;
        private readonly FloatPredicate _top;
        private readonly FloatPredicate _left;
        private readonly CompiledSlideShowViewWhere _view;
        private readonly CompiledSlideShowWindowWhere[] _or;
        private readonly CompiledSlideShowWindowWhere[] _and;
        private readonly CompiledSlideShowWindowWhere _not;

        /// <summary>
        /// Only From creates instances, so _view is always either null or a fully compiled view
        /// filter.
        /// </summary>
        private CompiledSlideShowWindowWhere(
            BoolPredicate active,
            BoolPredicate isFullScreen,
            FloatPredicate width,
            FloatPredicate height,
            FloatPredicate top,
            FloatPredicate left,
            CompiledSlideShowViewWhere view,
            CompiledSlideShowWindowWhere[] or,
            CompiledSlideShowWindowWhere[] and,
            CompiledSlideShowWindowWhere not)
        {
            _active = active;
            _isFullScreen = isFullScreen;
            _width = width;
            _height = height;
            _top = top;
            _left = left;
            _view = view;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Null gives null. A null View compiles to a null _view, which Matches treats as "no view
        /// condition".
        /// </summary>
        public static CompiledSlideShowWindowWhere From(SlideShowWindowWhere where)
        {
            if (where is null) return null;

            // The four FloatPredicate parameters are adjacent. A wrong argument order here still
            // compiles but tests the wrong dimension.
            return new CompiledSlideShowWindowWhere(
                where.Active,
                where.IsFullScreen,
                where.Width,
                where.Height,
                where.Top,
                where.Left,
                CompiledSlideShowViewWhere.From(where.View),
                where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not)
            );
        }

        /// <summary>
        /// Ignores the field predicates and the nested View filter and checks $or and $and only.
        /// Clause results come from each clause's own MatchesIndex, so a nested View filter never
        /// affects this result.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or is not null)
            {
                // An empty or all-null $or rejects the index.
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
        /// Window fields are checked first, then the nested view, then the $or, $and and $not
        /// composition. The first failing condition ends the evaluation.
        /// </summary>
        public bool Matches(ICachedSlideShowWindow cache)
        {
            if (_active is not null
                && !_active.Matches(cache.Active))
                return false;
            if (_isFullScreen is not null
                && !_isFullScreen.Matches(cache.IsFullScreen))
                return false;
            if (_width is not null
                && !_width.Matches(cache.Width))
                return false;
            if (_height is not null
                && !_height.Matches(cache.Height))
                return false;
            if (_top is not null
                && !_top.Matches(cache.Top))
                return false;
            if (_left is not null
                && !_left.Matches(cache.Left))
                return false;
            // Once a View condition is given, a window without a cached view never matches. This
            // holds even if the View filter is empty or could match null values.
            if (_view is not null)
            {
                // Read once into a local so the same view object is both null-checked and matched.
                var __child = cache.View;
                if (__child is null) return false;
                if (!_view.Matches(__child)) return false;
            }

            if (_or is not null)
            {
                // An $or with no non-null clauses fails the whole window filter.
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
            // The $not clause sees the whole window, including its view, so it can negate a view
            // condition as well.
            if (_not is not null && _not.Matches(cache)) return false;
            return true;
        }

    }
}

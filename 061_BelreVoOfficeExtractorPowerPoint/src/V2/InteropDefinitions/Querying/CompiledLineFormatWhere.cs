/*
 * Compiles a LineFormatWhere query into a form that can be evaluated against a cached line format,
 * then answers whether a given cache satisfies it. From walks the query once, wrapping each string
 * filter in a CompiledStringPredicate and compiling nested color, $or, $and and $not clauses
 * recursively. Matches applies every set filter as a conjunction, then the $or, $and and $not
 * combinators. MatchesIndex looks only at the $or and $and clauses and never at the property
 * filters, so a caller that tests list positions uses it together with Matches. Instances are
 * immutable once built.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Each field left null places no constraint on the cache, so a compiled query with nothing set
    /// matches every non-null cache.
    /// </summary>
    public sealed class CompiledLineFormatWhere
    {
        private readonly BoolPredicate _visible;
        private readonly FloatPredicate _weight;
        private readonly FloatPredicate _transparency;
        private readonly CompiledStringPredicate _dashStyle;
        private readonly CompiledStringPredicate _style;
        private readonly CompiledStringPredicate _pattern;
        private readonly BoolPredicate _insetPen;
        private readonly CompiledStringPredicate _beginArrowheadStyle;
        private readonly CompiledStringPredicate _endArrowheadStyle;
        private readonly CompiledStringPredicate _beginArrowheadLength;
        private readonly CompiledStringPredicate _endArrowheadLength;
        private readonly CompiledStringPredicate _beginArrowheadWidth;
        private readonly CompiledStringPredicate _endArrowheadWidth;
        /// <summary>
        /// Unlike the scalar filters, a set color filter also requires the cached color to be
        /// present, because a null ForeColor or BackColor fails the match outright.
        /// </summary>
        private readonly CompiledColorFormatWhere _foreColor;
        private readonly CompiledColorFormatWhere _backColor;
        /// <summary>
        /// At least one non-null clause in _or must match; null entries are skipped, so an empty or
        /// all-null array can never be satisfied.
        /// </summary>
        private readonly CompiledLineFormatWhere[] _or;
        /// <summary>
        /// Every non-null clause in _and must match; null entries are ignored, so an empty array
        /// always passes.
        /// </summary>
        private readonly CompiledLineFormatWhere[] _and;
        /// <summary>
        /// A single negated clause: the cache fails if this clause matches it.
        /// </summary>
        private readonly CompiledLineFormatWhere _not;

        private CompiledLineFormatWhere(
            BoolPredicate visible,
            FloatPredicate weight,
            FloatPredicate transparency,
            CompiledStringPredicate dashStyle,
            CompiledStringPredicate style,
            CompiledStringPredicate pattern,
            BoolPredicate insetPen,
            CompiledStringPredicate beginArrowheadStyle,
            CompiledStringPredicate endArrowheadStyle,
            CompiledStringPredicate beginArrowheadLength,
            CompiledStringPredicate endArrowheadLength,
            CompiledStringPredicate beginArrowheadWidth,
            CompiledStringPredicate endArrowheadWidth,
            CompiledColorFormatWhere foreColor,
            CompiledColorFormatWhere backColor,
            CompiledLineFormatWhere[] or,
            CompiledLineFormatWhere[] and,
            CompiledLineFormatWhere not)
        {
            _visible = visible;
            _weight = weight;
            _transparency = transparency;
            _dashStyle = dashStyle;
            _style = style;
            _pattern = pattern;
            _insetPen = insetPen;
            _beginArrowheadStyle = beginArrowheadStyle;
            _endArrowheadStyle = endArrowheadStyle;
            _beginArrowheadLength = beginArrowheadLength;
            _endArrowheadLength = endArrowheadLength;
            _beginArrowheadWidth = beginArrowheadWidth;
            _endArrowheadWidth = endArrowheadWidth;
            _foreColor = foreColor;
            _backColor = backColor;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for a null query, which lets callers and the recursive calls below treat an
        /// absent clause and an unset filter the same way.
        /// </summary>
        public static CompiledLineFormatWhere From(LineFormatWhere where)
        {
            if (where is null)
            {
                return null;
            }

            // Bool and float predicates are stored as given, while each string filter is wrapped
            // only when present. Or and And are converted element by element, so a null entry
            // stays null at the same position and is skipped during matching.
            return new CompiledLineFormatWhere(
                where.Visible,
                where.Weight,
                where.Transparency,
                where.DashStyle is null ? null : new CompiledStringPredicate(where.DashStyle),
                where.Style is null ? null : new CompiledStringPredicate(where.Style),
                where.Pattern is null ? null : new CompiledStringPredicate(where.Pattern),
                where.InsetPen,
                where.BeginArrowheadStyle is null ? null : new CompiledStringPredicate(where.BeginArrowheadStyle),
                where.EndArrowheadStyle is null ? null : new CompiledStringPredicate(where.EndArrowheadStyle),
                where.BeginArrowheadLength is null ? null : new CompiledStringPredicate(where.BeginArrowheadLength),
                where.EndArrowheadLength is null ? null : new CompiledStringPredicate(where.EndArrowheadLength),
                where.BeginArrowheadWidth is null ? null : new CompiledStringPredicate(where.BeginArrowheadWidth),
                where.EndArrowheadWidth is null ? null : new CompiledStringPredicate(where.EndArrowheadWidth),
                CompiledColorFormatWhere.From(where.ForeColor),
                CompiledColorFormatWhere.From(where.BackColor),
                where.Or is null ? null : Array.ConvertAll(where.Or, w => From(w)),
                where.And is null ? null : Array.ConvertAll(where.And, w => From(w)),
                From(where.Not));
        }

        /// <summary>
        /// Decides from position alone whether this query can apply to the element at index. A node
        /// without $or or $and returns true, so leaf clauses impose no index restriction. $not is
        /// not consulted here.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // Example: with $or = [A, B], where A returns false and B returns true for this index,
            // the loop stops at B and the check passes. With $or = [] the flag stays false and the
            // method returns false.
            if (_or != null)
            {
                bool matched = false;
                foreach (CompiledLineFormatWhere clause in _or)
                {
                    if (clause != null && clause.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // The first non-null $and clause that rejects the index ends the method with false.
            if (_and != null)
            {
                foreach (CompiledLineFormatWhere clause in _and)
                {
                    if (clause != null && !clause.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Checks run in field order and stop at the first failure. The cache is read for every set
        /// filter, so callers pass a non-null cache; CompiledMasterWhere checks each element for
        /// null before calling.
        /// </summary>
        public bool Matches(ICachedLineFormat cache)
        {
            if (_visible != null && !_visible.Matches(cache.Visible))
            {
                return false;
            }

            if (_weight != null && !_weight.Matches(cache.Weight))
            {
                return false;
            }

            if (_transparency != null && !_transparency.Matches(cache.Transparency))
            {
                return false;
            }

            // The enum-valued properties are compared as their ToString names. A missing value
            // reaches the string predicate as null rather than causing a failure here.
            if (_dashStyle != null && !_dashStyle.Matches(cache.DashStyle?.ToString()))
            {
                return false;
            }

            if (_style != null && !_style.Matches(cache.Style?.ToString()))
            {
                return false;
            }

            if (_pattern != null && !_pattern.Matches(cache.Pattern?.ToString()))
            {
                return false;
            }

            if (_insetPen != null && !_insetPen.Matches(cache.InsetPen))
            {
                return false;
            }

            if (_beginArrowheadStyle != null && !_beginArrowheadStyle.Matches(cache.BeginArrowheadStyle?.ToString()))
            {
                return false;
            }

            if (_endArrowheadStyle != null && !_endArrowheadStyle.Matches(cache.EndArrowheadStyle?.ToString()))
            {
                return false;
            }

            if (_beginArrowheadLength != null && !_beginArrowheadLength.Matches(cache.BeginArrowheadLength?.ToString()))
            {
                return false;
            }

            if (_endArrowheadLength != null && !_endArrowheadLength.Matches(cache.EndArrowheadLength?.ToString()))
            {
                return false;
            }

            if (_beginArrowheadWidth != null && !_beginArrowheadWidth.Matches(cache.BeginArrowheadWidth?.ToString()))
            {
                return false;
            }

            if (_endArrowheadWidth != null && !_endArrowheadWidth.Matches(cache.EndArrowheadWidth?.ToString()))
            {
                return false;
            }

            // The nested color query is only evaluated against a present color, and a missing one
            // counts as a mismatch.
            if (_foreColor != null)
            {
                ICachedColorFormat cached = cache.ForeColor;
                if (cached is null)
                {
                    return false;
                }

                if (!_foreColor.Matches(cached))
                {
                    return false;
                }
            }

            if (_backColor != null)
            {
                ICachedColorFormat cached = cache.BackColor;
                if (cached is null)
                {
                    return false;
                }

                if (!_backColor.Matches(cached))
                {
                    return false;
                }
            }

            // Example: a query with a weight filter and $or = [A, B] passes only if the weight
            // matches and A or B also matches the same cache.
            if (_or != null)
            {
                bool matched = false;
                foreach (CompiledLineFormatWhere clause in _or)
                {
                    if (clause != null && clause.Matches(cache))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            if (_and != null)
            {
                foreach (CompiledLineFormatWhere clause in _and)
                {
                    if (clause != null && !clause.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // $not is evaluated last, after all positive conditions have passed.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}

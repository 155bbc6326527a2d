/*
 * Compiles a MasterWhere query and evaluates it against a cached slide master. From recursively
 * compiles the name filter, the nested text style, font scheme and color scheme queries, the shape
 * and custom layout queries, and the $or, $and and $not clauses. Matches treats every set filter
 * as a required condition. Each single nested object must exist and match. The shape and custom
 * layout filters are satisfied when any one list element matches, with each element's position
 * checked through the nested query's MatchesIndex before its content is checked with Matches.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledMasterWhere
    {
        private readonly CompiledStringPredicate _name;
        private readonly CompiledTextStylesWhere _textStyles;
        private readonly CompiledFontSchemeWhere _fontScheme;
        private readonly CompiledColorSchemeWhere _colorScheme;
        /// <summary>
        /// The shape and custom layout queries are tested against each element of a list rather
        /// than against a single object, so they act as "some element matches".
        /// </summary>
        private readonly CompiledShapeWhere _shapes;
        private readonly CompiledCustomLayoutWhere _customLayouts;
        private readonly CompiledMasterWhere[] _or;
        private readonly CompiledMasterWhere[] _and;
        private readonly CompiledMasterWhere _not;

        private CompiledMasterWhere(
            CompiledStringPredicate name,
            CompiledTextStylesWhere textStyles,
            CompiledFontSchemeWhere fontScheme,
            CompiledColorSchemeWhere colorScheme,
            CompiledShapeWhere shapes,
            CompiledCustomLayoutWhere customLayouts,
            CompiledMasterWhere[] or,
            CompiledMasterWhere[] and,
            CompiledMasterWhere not)
        {
            _name = name;
            _textStyles = textStyles;
            _fontScheme = fontScheme;
            _colorScheme = colorScheme;
            _shapes = shapes;
            _customLayouts = customLayouts;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null query compiles to null. Null entries inside $or and $and stay null and are
        /// skipped when matching.
        /// </summary>
        public static CompiledMasterWhere From(MasterWhere where)
        {
            if (where is null)
            {
                return null;
            }

            return new CompiledMasterWhere(
                where.Name is null ? null : new CompiledStringPredicate(where.Name),
                CompiledTextStylesWhere.From(where.TextStyles),
                CompiledFontSchemeWhere.From(where.FontScheme),
                CompiledColorSchemeWhere.From(where.ColorScheme),
                CompiledShapeWhere.From(where.Shapes),
                CompiledCustomLayoutWhere.From(where.CustomLayouts),
                where.Or is null ? null : Array.ConvertAll(where.Or, w => From(w)),
                where.And is null ? null : Array.ConvertAll(where.And, w => From(w)),
                From(where.Not));
        }

        /// <summary>
        /// Only $or and $and take part here, using the same rules as the line format version. An
        /// empty $or fails, an empty $and passes, and a node without either passes every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or != null)
            {
                bool matched = false;
                foreach (CompiledMasterWhere clause in _or)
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

            if (_and != null)
            {
                foreach (CompiledMasterWhere clause in _and)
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
        /// Conditions are evaluated in field order and the method returns false at the first one
        /// that fails; $not is applied last.
        /// </summary>
        public bool Matches(ICachedMaster cache)
        {
            if (_name != null && !_name.Matches(cache.Name))
            {
                return false;
            }

            // A set nested filter requires the nested object to exist, so a null TextStyles fails
            // rather than being ignored.
            if (_textStyles != null)
            {
                ICachedTextStyles cached = cache.TextStyles;
                if (cached is null)
                {
                    return false;
                }

                if (!_textStyles.Matches(cached))
                {
                    return false;
                }
            }

            if (_fontScheme != null)
            {
                ICachedFontScheme cached = cache.FontScheme;
                if (cached is null)
                {
                    return false;
                }

                if (!_fontScheme.Matches(cached))
                {
                    return false;
                }
            }

            if (_colorScheme != null)
            {
                ICachedColorScheme cached = cache.ColorScheme;
                if (cached is null)
                {
                    return false;
                }

                if (!_colorScheme.Matches(cached))
                {
                    return false;
                }
            }

            // A null shape list fails, and so does an empty one, because no element can set
            // matched.
            if (_shapes != null)
            {
                IReadOnlyList<ICachedShape> cached = cache.Shapes;
                if (cached is null)
                {
                    return false;
                }

                bool matched = false;
                // The counter is incremented for null elements too, so positions follow the list
                // itself. Example: for [null, s1], s1 is tested at index 1.
                int cachedIndex = 0;
                foreach (ICachedShape cachedShape in cached)
                {
                    // MatchesIndex runs before Matches, so a shape at a position excluded by the
                    // nested $or or $and is rejected without its content being examined.
                    if (cachedShape != null && _shapes.MatchesIndex(cachedIndex) && _shapes.Matches(cachedShape))
                    {
                        matched = true;
                        break;
                    }

                    cachedIndex++;
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Follows the same rules as the shape list: a null or empty layout list fails, and one
            // element that passes both the index and content checks is enough.
            if (_customLayouts != null)
            {
                IReadOnlyList<ICachedCustomLayout> cached = cache.CustomLayouts;
                if (cached is null)
                {
                    return false;
                }

                bool matched = false;
                int cachedIndex = 0;
                foreach (ICachedCustomLayout cachedCustomLayout in cached)
                {
                    if (cachedCustomLayout != null && _customLayouts.MatchesIndex(cachedIndex) && _customLayouts.Matches(cachedCustomLayout))
                    {
                        matched = true;
                        break;
                    }

                    cachedIndex++;
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Combinators are applied to the whole master, after every property and nested filter
            // has already passed.
            if (_or != null)
            {
                bool matched = false;
                foreach (CompiledMasterWhere clause in _or)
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
                foreach (CompiledMasterWhere clause in _and)
                {
                    if (clause != null && !clause.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // A cache that satisfies the negated clause is rejected even if everything above
            // matched.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}

/*
 * Turns a gradient-stop filter into a tree that can be evaluated directly. From walks a
 * GradientStopWhere once: it keeps the position and transparency predicates, compiles the color
 * filter and recurses into the $or, $and and $not branches. Matches tests a cached gradient stop
 * against that tree, checking the stop's own property predicates before combining the branch
 * results. MatchesIndex applies the same $or/$and combination to a stop's index. Every field is
 * readonly and is set only in the private constructor, so one compiled tree can be reused across
 * many stops.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Compiled (optimized) version of GradientStopWhere.
    /// </summary>
    public sealed class CompiledGradientStopWhere
    {
        /// <summary>
        /// A null field means the condition is absent and is not checked; the two float predicates
        /// are taken from the source filter as they are, without compilation.
        /// </summary>
        private readonly FloatPredicate _position;
        private readonly FloatPredicate _transparency;
        private readonly CompiledColorFormatWhere _color;
        /// <summary>
        /// In the $or branches, at least one non-null branch must match; null entries from the
        /// source array stay null here and never count as a match.
        /// </summary>
        private readonly CompiledGradientStopWhere[] _or;
        /// <summary>
        /// In the $and branches, every non-null branch must match; null entries are skipped and so
        /// count as passing.
        /// </summary>
        private readonly CompiledGradientStopWhere[] _and;
        private readonly CompiledGradientStopWhere _not;

        private CompiledGradientStopWhere(
            FloatPredicate position,
            FloatPredicate transparency,
            CompiledColorFormatWhere color,
            CompiledGradientStopWhere[] or,
            CompiledGradientStopWhere[] and,
            CompiledGradientStopWhere not)
        {
            _position = position;
            _transparency = transparency;
            _color = color;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>Compile a GradientStopWhere object.</summary>
        public static CompiledGradientStopWhere From(GradientStopWhere? where)
        {
            // A null filter compiles to null, which the fields of this class treat as "no
            // condition".
            if (where == null) return null;
            
            return new CompiledGradientStopWhere(
                where.Position,
                where.Transparency,
                CompiledColorFormatWhere.From(where.Color),
                where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not));
        }

        /// <summary>
        /// Check if a gradient stop index matches.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // An empty $or array leaves matched false, so a filter with "$or": [] rejects every
            // index, while an empty $and array passes.
            if (_or != null)
            {
                bool matched = false;
                foreach (var where in _or)
                {
                    if (where != null && where.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var where in _and)
                {
                    if (where != null && !where.MatchesIndex(index)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Check if gradient stop properties match.
        /// </summary>
        public bool Matches(ICachedGradientStop cache)
        {
            // The stop's own property predicates run first, and a stop failing any of them is
            // rejected before any branch is evaluated. For example, a position predicate that
            // rejects 0.5 returns false for a stop at 0.5 even if an $or branch would accept it.
            if (_position != null && !_position.Matches(cache.Position)) return false;
            if (_transparency != null && !_transparency.Matches(cache.Transparency)) return false;
            if (_color != null)
            {
                // A color condition requires the stop to have a color; a stop whose cached Color
                // is null fails instead of being passed to the compiled color filter.
                if (cache.Color == null) return false;
                if (!_color.Matches(cache.Color)) return false;
            }

            if (_or != null)
            {
                bool matched = false;
                foreach (var where in _or)
                {
                    if (where != null && where.Matches(cache))
                    {
                        matched = true;
                        break;
                    }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var where in _and)
                {
                    if (where != null && !where.Matches(cache)) return false;
                }
            }

            // $not is applied last and negates its whole subtree, including that subtree's own $or
            // and $and branches.
            if (_not != null && _not.Matches(cache)) return false;

            return true;
        }
    }
}

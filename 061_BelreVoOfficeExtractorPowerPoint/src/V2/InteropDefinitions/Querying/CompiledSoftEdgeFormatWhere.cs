/*
 * Evaluates a soft edge format query against cached soft edge data. From compiles a deserialized
 * SoftEdgeFormatWhere by wrapping the type predicate, passing the radius predicate through
 * unchanged and recursing into the Or, And and Not branches. A null query compiles to null.
 * Matches applies the type and radius criteria and then the branches, returning false at the first
 * unmet one, and a null criterion imposes nothing.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Data;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledSoftEdgeFormatWhere
    {
        private readonly CompiledStringPredicate _type;
        private readonly FloatPredicate _radius;
        private readonly CompiledSoftEdgeFormatWhere[] _or;
        private readonly CompiledSoftEdgeFormatWhere[] _and;
        private readonly CompiledSoftEdgeFormatWhere _not;

        private CompiledSoftEdgeFormatWhere(CompiledStringPredicate type, FloatPredicate radius, CompiledSoftEdgeFormatWhere[] or, CompiledSoftEdgeFormatWhere[] and, CompiledSoftEdgeFormatWhere not)
        {
            _type = type;
            _radius = radius;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null entry in the Or or And arrays becomes null through the recursive call and is
        /// skipped later when matching.
        /// </summary>
        public static CompiledSoftEdgeFormatWhere From(SoftEdgeFormatWhere @where)
        {
            if (@where is null) { return null; }
            return new
            (
                @where.Type is null ? null : new(@where.Type),
                @where.Radius,
                @where.Or is null ? null : Array.ConvertAll(@where.Or, w => From(w)),
                @where.And is null ? null : Array.ConvertAll(@where.And, w => From(w)),
                From(@where.Not)
            );
        }

        /// <summary>
        /// Verifies that the given zero-based index matches the statement.
        /// </summary>
        /// <param name="index">Index.</param>
        /// <returns>True if the value matches, false otherwise.</returns>
        public bool MatchesIndex(int index)
        {
            // The format has no index criterion of its own, so only the Or and And branches can
            // restrict a position. With neither set, every index passes, and an Or with no
            // non-null entries rejects every index.
            if (_or is not null)
            {
                var matched = false;

                foreach (var statement in _or)
                {
                    if (statement is not null)
                    {
                        if (statement.MatchesIndex(index))
                        {
                            matched = true;
                            break;
                        }
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            if (_and is not null)
            {
                foreach (var statement in _and)
                {
                    if (statement is not null)
                    {
                        if (!statement.MatchesIndex(index))
                        {
                            return false;
                        }
                    }
                }
            }

            return true;
        }

        public bool Matches(ICachedSoftEdgeFormat cache)
        {
            // Type is compared in its string form, or as null when no type is cached. The cache
            // must be non-null because its members are read without a check.
            if (_type is not null && !_type.Matches(cache.Type?.ToString()))
            {
                return false;
            }

            if (_radius is not null && !_radius.Matches(cache.Radius))
            {
                return false;
            }

            // At least one non-null Or entry must match the same cache. An empty or all-null array
            // fails.
            if (_or is not null)
            {
                var matched = false;

                foreach (var statement in _or)
                {
                    if (statement is not null)
                    {
                        if (statement.Matches(cache))
                        {
                            matched = true;
                            break;
                        }
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            // Every non-null And entry must match. Null entries are skipped, and an empty array
            // passes.
            if (_and is not null)
            {
                foreach (var statement in _and)
                {
                    if (statement is not null)
                    {
                        if (!statement.Matches(cache))
                        {
                            return false;
                        }
                    }
                }
            }

            // The format fails if the negated statement matches it. This runs last, after all
            // positive checks have passed.
            if (_not is not null)
            {
                if (_not.Matches(cache))
                {
                    return false;
                }
            }

            return true;
        }
    }
}

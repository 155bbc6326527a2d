/*
 * Compiles a design query and evaluates it against a cached design. From wraps Name in a
 * CompiledStringPredicate and compiles the SlideMaster query and the nested $or, $and and $not
 * queries recursively. Matches checks the name, then the slide master, then the combinators.
 * MatchesIndex is a position-only test that uses the $or and $and branches.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledDesignWhere
    {
        private readonly CompiledStringPredicate _name;

        private readonly CompiledMasterWhere _slideMaster;

        private readonly CompiledDesignWhere[] _or;

        private readonly CompiledDesignWhere[] _and;

        private readonly CompiledDesignWhere _not;

        private CompiledDesignWhere(CompiledStringPredicate name,CompiledMasterWhere slideMaster,CompiledDesignWhere[] or,CompiledDesignWhere[] and,CompiledDesignWhere not)
        {
            _name = name;
            _slideMaster = slideMaster;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// A null query gives null. Array.ConvertAll keeps combinator positions, and null entries
        /// stay null.
        /// </summary>
        public static CompiledDesignWhere From(DesignWhere where)
        {
            if (where == null)
            {
                return null;
            }

            return new CompiledDesignWhere(name: where.Name != null ? new CompiledStringPredicate(where.Name) : null,slideMaster: CompiledMasterWhere.From(where.SlideMaster),or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,and: where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,not: From(where.Not));
        }

        /// <summary>
        /// Ignores the name, the slide master and _not. With no $or or $and, every index is
        /// accepted, and an empty $or rejects every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if ((_or != null))
            {
                var anyMatched = false;
                foreach (var element in _or)
                {
                    if ((element != null) && (element.MatchesIndex(index: index)))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!(anyMatched))
                {
                    return false;
                }
            }

            if ((_and != null))
            {
                foreach (var element in _and)
                {
                    if ((element != null) && (!element.MatchesIndex(index: index)))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Returns false at the first failed check. A query with nothing set accepts any design
        /// without reading the cache.
        /// </summary>
        public bool Matches(ICachedDesign cache)
        {
            if ((_name != null) && (!(_name.Matches(cache.Name))))
            {
                return false;
            }

            // If the query names a slide master and the cached design has none, the design fails
            // instead of the condition being skipped.
            if (_slideMaster != null)
            {
                var cachedSlideMaster = cache.SlideMaster;
                if (cachedSlideMaster == null)
                {
                    return false;
                }

                if (!(_slideMaster.Matches(cachedSlideMaster)))
                {
                    return false;
                }
            }

            if ((_or != null))
            {
                var anyMatched = false;
                foreach (var element in _or)
                {
                    if ((element != null) && (element.Matches(cache: cache)))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!(anyMatched))
                {
                    return false;
                }
            }

            if ((_and != null))
            {
                foreach (var element in _and)
                {
                    if ((element != null) && (!element.Matches(cache: cache)))
                    {
                        return false;
                    }
                }
            }

            // The $not sub-query is run with its own full Matches. For example, a design named "A"
            // passes a query whose $not requires the name "A" only if that inner predicate rejects
            // "A".
            if ((_not != null) && (_not.Matches(cache: cache)))
            {
                return false;
            }

            return true;
        }
    }
}

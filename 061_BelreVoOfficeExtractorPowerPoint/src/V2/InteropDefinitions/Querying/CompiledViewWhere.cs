/*
 * Compiled form of a ViewWhere filter, used to test a cached view directly or through
 * CompiledWindowWhere as a window's view. From wraps the type string predicate in a
 * CompiledStringPredicate, copies the int predicates as they are, compiles the active-slide filter
 * with CompiledSlideWhere and recursively compiles the $or, $and and $not nodes. Matches checks
 * each field that is set, in turn, and returns false at the first mismatch, leaving the logical
 * branches for last. Fields left unset impose no condition.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledViewWhere
    {
        private readonly CompiledStringPredicate _type;
        private readonly IntPredicate _activeSlideId;
        private readonly IntPredicate _zoom;
        private readonly CompiledSlideWhere _activeSlide;
        private readonly CompiledViewWhere[] _or;
        private readonly CompiledViewWhere[] _and;
        private readonly CompiledViewWhere _not;

        private CompiledViewWhere(CompiledStringPredicate type, IntPredicate activeSlideId, IntPredicate zoom, CompiledSlideWhere activeSlide, CompiledViewWhere[] or, CompiledViewWhere[] and, CompiledViewWhere not)
        {
            _type = type;
            _activeSlideId = activeSlideId;
            _zoom = zoom;
            _activeSlide = activeSlide;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledViewWhere From(ViewWhere where)
        {
            if(where == null)
            {
                return null;
            }

            // Only the string predicate needs a compiled wrapper; the IntPredicate values are used
            // directly in Matches.
            CompiledStringPredicate compiledType = where.Type != null
                ? new CompiledStringPredicate(where.Type)
                : null;
            IntPredicate compiledActiveSlideId = where.ActiveSlideId;
            IntPredicate compiledZoom = where.Zoom;
            CompiledSlideWhere compiledActiveSlide = CompiledSlideWhere.From(where.ActiveSlide);

            ViewWhere[] rawOrNested = where.Or;
            CompiledViewWhere[] compiledOrNested = rawOrNested != null
                ? Array.ConvertAll(rawOrNested, nested => From(nested))
                : null;

            ViewWhere[] rawAndNested = where.And;
            CompiledViewWhere[] compiledAndNested = rawAndNested != null
                ? Array.ConvertAll(rawAndNested, nested => From(nested))
                : null;

            // From(null) returns null, so an absent $not stays null and is skipped in Matches.
            CompiledViewWhere compiledNot = From(where.Not);

            return new CompiledViewWhere(compiledType, compiledActiveSlideId, compiledZoom, compiledActiveSlide, compiledOrNested, compiledAndNested, compiledNot);
        }

        /// <summary>
        /// Consults only the $or and $and branches. With neither set, any index matches, and an
        /// empty $or array matches none.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledViewWhere branch in _or)
                {
                    if(branch != null && branch.MatchesIndex(index))
                    {
                        matchedAny = true;
                        break;
                    }
                }
                if(!matchedAny)
                {
                     return false;
                }
            }

            if(_and != null)
            {
                foreach(CompiledViewWhere branch in _and)
                {
                    if(branch != null && !branch.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        public bool Matches(ICachedView cache)
        {
            // The view type is compared in its string form; a null type passes null to the string
            // predicate.
            if(_type != null && !_type.Matches(cache.Type?.ToString()))
            {
                return false;
            }

            if(_activeSlideId != null && !_activeSlideId.Matches(cache.ActiveSlideId))
            {
                return false;
            }

            if(_zoom != null && !_zoom.Matches(cache.Zoom))
            {
                return false;
            }

            if(_activeSlide != null)
            {
                // When an active-slide filter is set, a view whose ActiveSlide is null or is not
                // an ICachedSlide fails at once instead of being handed to the slide filter.
                if(!(cache.ActiveSlide is ICachedSlide cachedActiveSlide))
                {
                    return false;
                }
                if(!_activeSlide.Matches(cachedActiveSlide))
                {
                    return false;
                }
            }

            // At least one non-null branch must match, so an empty array or one holding only nulls
            // rejects the view.
            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledViewWhere branch in _or)
                {
                    if(branch != null && branch.Matches(cache))
                    {
                        matchedAny = true;
                        break;
                    }
                }
                if(!matchedAny)
                {
                    return false;
                }
            }

            if(_and != null)
            {
                foreach(CompiledViewWhere branch in _and)
                {
                    // Null $and entries count as satisfied.
                    if(branch != null && !branch.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // $not rejects the view when its nested filter matches the same view.
            if(_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}

/*
 * Compiles a section filter from SectionWhere and tests cached sections against it. From wraps the
 * name predicate in CompiledStringPredicate, keeps the slide-count and first-slide-index
 * predicates as given, and compiles the $or, $and and $not children recursively; null sub-filters
 * stay null. Matches rejects a section at the first failing field predicate. It then requires one
 * matching $or child, all non-null $and children and no $not match.
 */
using System;
using System.Diagnostics.CodeAnalysis;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledSectionWhere
    {

        private readonly CompiledStringPredicate _name;
        private readonly IntPredicate _slidesCount;
        private readonly IntPredicate _firstSlideIndex;
        private readonly CompiledSectionWhere[] _or;
        private readonly CompiledSectionWhere[] _and;
        private readonly CompiledSectionWhere _not;


        private CompiledSectionWhere(
            CompiledStringPredicate name, IntPredicate slidesCount, IntPredicate firstSlideIndex, CompiledSectionWhere[] or, CompiledSectionWhere[] and, CompiledSectionWhere not)
        {
            this._name = name;
            this._slidesCount = slidesCount;
            this._firstSlideIndex = firstSlideIndex;
            this._or = or;
            this._and = and;
            this._not = not;
        }
        #region Queryable Accessors

        #endregion

        /// <summary>
        /// Creates a CompiledSectionWhere instance from the given SectionWhere.
        /// Returns null if given null.
        /// </summary>
        [return: NotNullIfNotNull("where")]
        public static CompiledSectionWhere From(SectionWhere? where)
        {
            // Returning null for null lets the recursive calls on Not and on array elements accept
            // missing sub-filters.
            if (where is null)
                return null;

            CompiledStringPredicate? name = where.Name is not null ? new CompiledStringPredicate(where.Name) : null;
            IntPredicate slidesCount = where.SlidesCount;
            IntPredicate firstSlideIndex = where.FirstSlideIndex;
            // Array elements keep their positions, and a null element compiles to a null child
            // that the matching loops skip.
            CompiledSectionWhere[]? or = where.Or is not null ? Array.ConvertAll(where.Or, w => From(w)) : null;
            CompiledSectionWhere[]? and = where.And is not null ? Array.ConvertAll(where.And, w => From(w)) : null;
            CompiledSectionWhere? not = CompiledSectionWhere.From(where.Not);
            
            // The null-forgiving operators only quiet the compiler; null fields are still checked
            // at every use.
            return new CompiledSectionWhere(name, slidesCount, firstSlideIndex, or!, and!, not!);
        }

        /// <summary>
        /// The class holds no index predicate of its own, so only the $or and $and children decide.
        /// With neither set, every index passes. An empty $or, or one holding only nulls, rejects
        /// every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledSectionWhere? child in this._or)
                {
                    if (child is not null && child.MatchesIndex(index))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledSectionWhere? child in this._and)
                {
                    if (child is not null && !child.MatchesIndex(index))
                        return false;
                }
            }

            // else return true since everything matched
            return true;
        }
        /// <summary>
        /// Example: Name is absent, SlidesCount accepts 3, and _or holds A, which rejects the
        /// section, and B, which accepts it. A section with 3 slides passes the field tests, B
        /// satisfies $or, and with no $and or $not the result is true.
        /// </summary>
        public bool Matches(ICachedSection cache)
        {
            if (this._name is not null && !this._name.Matches(cache.Name))
                return false;
            if (this._slidesCount is not null && !this._slidesCount.Matches(cache.SlidesCount))
                return false;
            if (this._firstSlideIndex is not null && !this._firstSlideIndex.Matches(cache.FirstSlideIndex))
                return false;

            if (this._or is not null)
            {
                var anyMatched = false;
                foreach (CompiledSectionWhere? child in this._or)
                {
                    if (child is not null && child.Matches(cache))
                    {
                        anyMatched = true;
                        break;
                    }
                }

                // No matching child, including the case of an empty $or array, rejects the
                // section.
                if (!anyMatched)
                    return false;
            }

            if (this._and is not null)
            {
                foreach (CompiledSectionWhere? child in this._and)
                {
                    if (child is not null && !child.Matches(cache))
                        return false;
                }
            }

            // $not runs only after everything else has passed, and a match there turns the result
            // to false.
            if (this._not is not null && this._not.Matches(cache))
                return false;

            // else return true since everything matched
            return true;
        }
    }
}

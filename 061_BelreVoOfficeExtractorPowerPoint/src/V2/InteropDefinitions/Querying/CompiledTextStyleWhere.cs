/*
 * Compiled form of a TextStyleWhere filter, used to test cached text styles. From walks the raw
 * filter tree once and turns its level filter and every nested $or, $and and $not node into
 * compiled objects, so matching needs no further conversion. Matches applies the level test first,
 * then requires at least one $or branch to match, every $and branch to match and the $not branch
 * to fail, stopping at the first failed check. MatchesIndex answers a narrower question about a
 * position number and consults only the $or and $and branches.
 */
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledTextStyleWhere
    {
        /// <summary>
        /// Filter applied to the style's numbered levels; null means the levels are not tested.
        /// </summary>
        private readonly CompiledTextStyleLevelWhere _levels;
        private readonly CompiledTextStyleWhere[] _or;
        private readonly CompiledTextStyleWhere[] _and;
        private readonly CompiledTextStyleWhere _not;

        private CompiledTextStyleWhere(CompiledTextStyleLevelWhere levels, CompiledTextStyleWhere[] or, CompiledTextStyleWhere[] and, CompiledTextStyleWhere not)
        {
            _levels = levels;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledTextStyleWhere From(TextStyleWhere where)
        {
            if(where == null)
            {
                return null;
            }

            CompiledTextStyleLevelWhere compiledLevels = CompiledTextStyleLevelWhere.From(where.Levels);

            TextStyleWhere[] rawOrNested = where.Or;
            // ConvertAll keeps the array's length and order; a null entry compiles to null through
            // From and is skipped later during matching.
            CompiledTextStyleWhere[] compiledOrNested = rawOrNested != null
                ? Array.ConvertAll(rawOrNested, nested => From(nested))
                : null;

            TextStyleWhere[] rawAndNested = where.And;
            CompiledTextStyleWhere[] compiledAndNested = rawAndNested != null
                ? Array.ConvertAll(rawAndNested, nested => From(nested))
                : null;

            CompiledTextStyleWhere compiledNot = From(where.Not);

            return new CompiledTextStyleWhere(compiledLevels, compiledOrNested, compiledAndNested, compiledNot);
        }

        /// <summary>
        /// Uses neither _levels nor _not, so a node with no $or or $and branches accepts every
        /// index. An empty $or array accepts no index, because no branch can set matchedAny.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledTextStyleWhere branch in _or)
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
                foreach(CompiledTextStyleWhere branch in _and)
                {
                    if(branch != null && !branch.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        public bool Matches(ICachedTextStyle cache)
        {
            if(_levels != null)
            {
                int levelsCount;
                if(!cache.TryGetLevelsCount(out int? rawLevelsCount)
                    || rawLevelsCount == null)
                {
                    return false;
                }
                levelsCount = (int)rawLevelsCount;

                bool matchedAny = false;
                // Levels are numbered from 1, so a count of 3 checks indices 1, 2 and 3. A count
                // of 0 leaves matchedAny false, and the style fails.
                for(int i = 1; i < levelsCount + 1; i++)
                {
                    // The cheap index test runs before the level is fetched, and a missing or null
                    // level moves on to the next index.
                    if(_levels.MatchesIndex(i)
                        && cache.TryGetLevels(i, out ICachedTextStyleLevel styleLevel)
                        && styleLevel != null
                        && _levels.Matches(styleLevel))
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

            if(_or != null)
            {
                bool matchedAny = false;
                foreach(CompiledTextStyleWhere branch in _or)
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
                foreach(CompiledTextStyleWhere branch in _and)
                {
                    // A null $and entry is treated as satisfied, while a null $or entry above can
                    // never satisfy its group.
                    if(branch != null && !branch.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            if(_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}

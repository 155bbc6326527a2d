/*
 * Defines a filter over individual chart legend entries and the compiled evaluator for it.
 * ChartLegendEntryWhere is deserialized from JSON with an Index predicate and $or, $and and $not
 * sub-filters, and CompiledChartLegendEntryWhere.From compiles it recursively. The legend filter
 * calls MatchesIndex and then Matches on the compiled form for each entry while it scans a legend.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ChartLegendEntryWhere : IQueryNode
    {
        /// <summary>
        /// Matches tests this against the entry's own cached Index, not against the position that
        /// the legend scan passes to MatchesIndex.
        /// </summary>
        public IntPredicate Index { get; set; }

        [JsonProperty("$or")]
        public ChartLegendEntryWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ChartLegendEntryWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ChartLegendEntryWhere Not { get; set; }

        /// <summary>
        /// Keeps JSON keys that map to no property rather than dropping them.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Uses the same child order and labels as the other filters: $or[i], then $and[i], then
        /// $not, skipping null entries without renumbering.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (this.Or != null)
            {
                for (int i = 0; i < this.Or.Length; i++)
                {
                    if (this.Or[i] != null)
                    {
                        yield return ($"$or[{i}]", this.Or[i]);
                    }
                }
            }

            if (this.And != null)
            {
                for (int i = 0; i < this.And.Length; i++)
                {
                    if (this.And[i] != null)
                    {
                        yield return ($"$and[{i}]", this.And[i]);
                    }
                }
            }

            if (this.Not != null)
            {
                yield return ($"$not", this.Not);
            }
        }
    }

    public sealed class CompiledChartLegendEntryWhere
    {
#pragma warning disable IDE0044 // Add readonly modifier
#pragma warning disable IDE0069 // Disposable fields should be disposed
        /// <summary>
        /// Stored as the deserialized IntPredicate with no conversion. Null means no index
        /// condition.
        /// </summary>
        private readonly IntPredicate _index;
        private readonly CompiledChartLegendEntryWhere[] _or;
        private readonly CompiledChartLegendEntryWhere[] _and;
        private readonly CompiledChartLegendEntryWhere _not;

        private CompiledChartLegendEntryWhere(
            IntPredicate index,
            CompiledChartLegendEntryWhere[] or,
            CompiledChartLegendEntryWhere[] and,
            CompiledChartLegendEntryWhere not)
        {
            this._index = index;
            this._or = or;
            this._and = and;
            this._not = not;
        }

        /// <summary>
        /// A null input yields null, which is how a legend filter without Entries ends up with no
        /// entry condition.
        /// </summary>
        public static CompiledChartLegendEntryWhere From(ChartLegendEntryWhere where)
        {
            if (where == null)
            {
                return null;
            }

            return new CompiledChartLegendEntryWhere(
                index: where.Index,
                or: where.Or != null ? System.Array.ConvertAll(where.Or, (w) => CompiledChartLegendEntryWhere.From(w)) : null,
                and: where.And != null ? System.Array.ConvertAll(where.And, (w) => CompiledChartLegendEntryWhere.From(w)) : null,
                not: CompiledChartLegendEntryWhere.From(where.Not));
        }

        /// <summary>
        /// Only the $or and $and sub-filters are checked at the given position. The Index predicate
        /// and $not are not consulted here. Example: a node with only Index set returns true for
        /// every position and leaves the Index test to Matches.
        /// </summary>
        public bool MatchesIndex(int index)
        { 
            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartLegendEntryWhere chartLegendEntryWhere in this._or)
                {
                    if (chartLegendEntryWhere != null && chartLegendEntryWhere.MatchesIndex(index))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                // An empty or all-null $or rejects every position.
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartLegendEntryWhere chartLegendEntryWhere in this._and)
                {
                    if (chartLegendEntryWhere != null && !chartLegendEntryWhere.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Passes when the Index predicate, if set, matches cache.Index, when at least one non-null
        /// $or entry and every non-null $and entry match, and when $not does not match. Each check
        /// returns false on its first failure.
        /// </summary>
        public bool Matches(ICachedChartLegendEntry cache)
        {
            if (this._index != null && !this._index.Matches(cache.Index)) { return false; }

            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartLegendEntryWhere chartLegendEntryWhere in this._or)
                {
                    if (chartLegendEntryWhere != null && chartLegendEntryWhere.Matches(cache))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartLegendEntryWhere chartLegendEntryWhere in this._and)
                {
                    // Null entries in $and are skipped rather than treated as failures.
                    if (chartLegendEntryWhere != null && !chartLegendEntryWhere.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // $not is tested last and only after every other check has passed.
            if (this._not != null && this._not.Matches(cache)) { return false; }

            return true;
        }
#pragma warning restore IDE0044 // Add readonly modifier
#pragma warning restore IDE0069 // Disposable fields should be disposed
    }
}

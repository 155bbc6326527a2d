/*
 * Filters chart legends from JSON and tests the compiled filter against cached legend data.
 * ChartLegendWhere carries predicates for position and layout, an Entries filter for legend
 * entries, and $or, $and and $not sub-filters. Through IQueryNode, the Entries filter is reported
 * as a child labelled entries ahead of the combinators. CompiledChartLegendWhere.From compiles the
 * tree and hands Entries to CompiledChartLegendEntryWhere. Matches accepts a legend when its own
 * predicates pass, at least one of its entries passes the entry filter, and the combinators agree.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ChartLegendWhere : IQueryNode
    {
        public StringPredicate Position { get; set; }

        public BoolPredicate IncludeInLayout { get; set; }

        /// <summary>
        /// Works as an existence test: the legend matches when any one entry passes this filter,
        /// not when all of them do.
        /// </summary>
        public ChartLegendEntryWhere Entries { get; set; }

        [JsonProperty("$or")]
        public ChartLegendWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ChartLegendWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ChartLegendWhere Not { get; set; }

        /// <summary>
        /// Keeps JSON keys that map to no property rather than dropping them.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Entries is yielded first under the label entries, so anything walking the tree sees it
        /// before $or, $and and $not.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (this.Entries != null)
            {
                yield return ("entries", this.Entries);
            }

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

    public sealed class CompiledChartLegendWhere
    {
#pragma warning disable IDE0044 // Add readonly modifier
#pragma warning disable IDE0069 // Disposable fields should be disposed
        private readonly CompiledStringPredicate _position;
        private readonly BoolPredicate _includeInLayout;
        /// <summary>
        /// Holds the compiled entry filter, or null when the legend filter has no Entries
        /// condition.
        /// </summary>
        private readonly CompiledChartLegendEntryWhere _entries;
        private readonly CompiledChartLegendWhere[] _or;
        private readonly CompiledChartLegendWhere[] _and;
        private readonly CompiledChartLegendWhere _not;

        private CompiledChartLegendWhere(
            CompiledStringPredicate position,
            BoolPredicate includeInLayout,
            CompiledChartLegendEntryWhere entries,
            CompiledChartLegendWhere[] or,
            CompiledChartLegendWhere[] and,
            CompiledChartLegendWhere not)
        {
            this._position = position;
            this._includeInLayout = includeInLayout;
            this._entries = entries;
            this._or = or;
            this._and = and;
            this._not = not;
        }

        /// <summary>
        /// Entries is compiled by CompiledChartLegendEntryWhere.From, which returns null when
        /// Entries is absent, so no entry condition applies.
        /// </summary>
        public static CompiledChartLegendWhere From(ChartLegendWhere where)
        {
            if (where == null)
            {
                return null;
            }

            return new CompiledChartLegendWhere(
                position: where.Position != null ? new CompiledStringPredicate(where.Position) : null,
                includeInLayout: where.IncludeInLayout,
                entries: CompiledChartLegendEntryWhere.From(where.Entries),
                or: where.Or != null ? System.Array.ConvertAll(where.Or, (w) => CompiledChartLegendWhere.From(w)) : null,
                and: where.And != null ? System.Array.ConvertAll(where.And, (w) => CompiledChartLegendWhere.From(w)) : null,
                not: CompiledChartLegendWhere.From(where.Not));
        }

        /// <summary>
        /// As in the other filters, only $or and $and decide the result here. Position,
        /// IncludeInLayout, Entries and $not are ignored.
        /// </summary>
        public bool MatchesIndex(int index)
        { 
            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartLegendWhere chartLegendWhere in this._or)
                {
                    if (chartLegendWhere != null && chartLegendWhere.MatchesIndex(index))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartLegendWhere chartLegendWhere in this._and)
                {
                    if (chartLegendWhere != null && !chartLegendWhere.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Checks run in this order: position, layout, entries, then $or, $and and $not. The first
        /// failure returns false.
        /// </summary>
        public bool Matches(ICachedChartLegend cache)
        {
            if (this._position != null && !this._position.Matches(cache.Position?.ToString())) { return false; }
            if (this._includeInLayout != null && !this._includeInLayout.Matches(cache.IncludeInLayout)) { return false; }
            if (this._entries != null) 
            {
                // When an entry filter is set, a legend whose Entries collection is null fails
                // outright. An empty collection also fails, because no entry can match.
                if (cache.Entries == null) { return false; }
                bool atLeastOneMatched = false;
                // currIndex counts every element, null ones included, so it is the entry's
                // position in cache.Entries. Example: for entries [e0, null, e2], e2 is tested
                // with index 2.
                int currIndex = 0;
                foreach (ICachedChartLegendEntry cachedEntry in cache.Entries)
                {
                    // An entry must pass both the position check and the property check, and the
                    // scan stops at the first entry that does.
                    if (cachedEntry != null && this._entries.MatchesIndex(currIndex) && this._entries.Matches(cachedEntry))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                    ++currIndex;
                }
                if (!atLeastOneMatched) { return false; }
            }

            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartLegendWhere chartLegendWhere in this._or)
                {
                    if (chartLegendWhere != null && chartLegendWhere.Matches(cache))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                // An $or that is empty or holds only nulls rejects the legend.
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartLegendWhere chartLegendWhere in this._and)
                {
                    if (chartLegendWhere != null && !chartLegendWhere.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // $not is tested against the whole legend, including any Entries condition inside it.
            if (this._not != null && this._not.Matches(cache)) { return false; }

            return true;
        }
#pragma warning restore IDE0044 // Add readonly modifier
#pragma warning restore IDE0069 // Disposable fields should be disposed
    }
}

/*
 * Describes a JSON filter over chart axes and turns it into a form that can be tested against
 * cached axis data. Newtonsoft.Json fills ChartAxisWhere with property predicates plus $or, $and
 * and $not sub-filters, and IQueryNode exposes those sub-filters as labelled children.
 * CompiledChartAxisWhere.From walks that tree once, wraps each string predicate in a
 * CompiledStringPredicate and compiles every sub-filter recursively. Matches then tests the
 * compiled tree against one ICachedChartAxis, and MatchesIndex tests only its $or and $and
 * branches against a position.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ChartAxisWhere : IQueryNode
    {
        /// <summary>
        /// String predicates are compiled later and tested against the text of the cached value, or
        /// against null when the cached value is null.
        /// </summary>
        public StringPredicate Type { get; set; }

        public StringPredicate AxisGroup { get; set; }

        public StringPredicate CategoryType { get; set; }

        public BoolPredicate HasTitle { get; set; }

        public StringPredicate AxisTitle { get; set; }

        public DoublePredicate MinimumScale { get; set; }

        public DoublePredicate MaximumScale { get; set; }

        public StringPredicate ScaleType { get; set; }

        public BoolPredicate ReversePlotOrder { get; set; }

        /// <summary>
        /// A matching axis must satisfy at least one $or entry and every $and entry, and must not
        /// satisfy $not.
        /// </summary>
        [JsonProperty("$or")]
        public ChartAxisWhere[] Or { get; set; }

        [JsonProperty("$and")]
        public ChartAxisWhere[] And { get; set; }

        [JsonProperty("$not")]
        public ChartAxisWhere Not { get; set; }

        /// <summary>
        /// JSON keys that map to no property are collected here instead of being dropped during
        /// deserialization.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }
        
        /// <summary>
        /// Yields children in the order $or, $and, $not, labelling each with its JSON path segment.
        /// Null array entries are skipped but keep their original index in the label, so for an $or
        /// of [null, X] the only child is labelled $or[1].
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

    public sealed class CompiledChartAxisWhere
    {
#pragma warning disable IDE0044 // Add readonly modifier
#pragma warning disable IDE0069 // Disposable fields should be disposed
        /// <summary>
        /// Each field is null when its property was absent from the filter, and a null field places
        /// no condition on the axis.
        /// </summary>
        private readonly CompiledStringPredicate _type;
        private readonly CompiledStringPredicate _axisGroup;
        private readonly CompiledStringPredicate _categoryType;
        private readonly BoolPredicate _hasTitle;
        private readonly CompiledStringPredicate _axisTitle;
        private readonly DoublePredicate _minimumScale;
        private readonly DoublePredicate _maximumScale;
        private readonly CompiledStringPredicate _scaleType;
        private readonly BoolPredicate _reversePlotOrder;
        private readonly CompiledChartAxisWhere[] _or;
        private readonly CompiledChartAxisWhere[] _and;
        private readonly CompiledChartAxisWhere _not;

        private CompiledChartAxisWhere(
            CompiledStringPredicate type,
            CompiledStringPredicate axisGroup,
            CompiledStringPredicate categoryType,
            BoolPredicate hasTitle,
            CompiledStringPredicate axisTitle,
            DoublePredicate minimumScale,
            DoublePredicate maximumScale,
            CompiledStringPredicate scaleType,
            BoolPredicate reversePlotOrder,
            CompiledChartAxisWhere[] or,
            CompiledChartAxisWhere[] and,
            CompiledChartAxisWhere not)
        {
            this._type = type;
            this._axisGroup = axisGroup;
            this._categoryType = categoryType;
            this._hasTitle = hasTitle;
            this._axisTitle = axisTitle;
            this._minimumScale = minimumScale;
            this._maximumScale = maximumScale;
            this._scaleType = scaleType;
            this._reversePlotOrder = reversePlotOrder;
            this._or = or;
            this._and = and;
            this._not = not;
        }

        /// <summary>
        /// Returns null for a null filter, so an absent $not compiles to null. A null element
        /// inside $or or $and stays a null element, and both match methods skip it.
        /// </summary>
        public static CompiledChartAxisWhere From(ChartAxisWhere where)
        {
            if (where == null)
            {
                return null;
            }

            return new CompiledChartAxisWhere(
                type: where.Type != null ? new CompiledStringPredicate(where.Type) : null,
                axisGroup: where.AxisGroup != null ? new CompiledStringPredicate(where.AxisGroup) : null,
                categoryType: where.CategoryType != null ? new CompiledStringPredicate(where.CategoryType) : null,
                hasTitle: where.HasTitle,
                axisTitle: where.AxisTitle != null ? new CompiledStringPredicate(where.AxisTitle) : null,
                minimumScale: where.MinimumScale,
                maximumScale: where.MaximumScale,
                scaleType: where.ScaleType != null ? new CompiledStringPredicate(where.ScaleType) : null,
                reversePlotOrder: where.ReversePlotOrder,
                or: where.Or != null ? Array.ConvertAll(where.Or, (w) => CompiledChartAxisWhere.From(w)) : null,
                and: where.And != null ? Array.ConvertAll(where.And, (w) => CompiledChartAxisWhere.From(w)) : null,
                not: CompiledChartAxisWhere.From(where.Not));
        }

        /// <summary>
        /// Only the $or and $and branches decide the result, each tested recursively with the same
        /// index. The node's own predicates and $not play no part, so a node without combinators
        /// returns true for every index.
        /// </summary>
        public bool MatchesIndex(int index)
        { 
            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartAxisWhere chartWhere in this._or)
                {
                    if (chartWhere != null && chartWhere.MatchesIndex(index))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                // An $or array that is empty or holds only nulls leaves this false, so "$or": []
                // rejects every index.
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartAxisWhere chartWhere in this._and)
                {
                    if (chartWhere != null && !chartWhere.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Property checks run first and return false on the first failure, then $or, $and and $not
        /// run in that order. The cache is read only for predicates that are set, so a node with
        /// nothing set returns true without touching it. Example: with Type set and matching, but
        /// $not also matching the axis, the result is false.
        /// </summary>
        public bool Matches(ICachedChartAxis cache)
        {
            // ?.ToString() hands the predicate null when the cached value is null, so
            // CompiledStringPredicate decides whether a missing value matches.
            if (this._type != null && !this._type.Matches(cache.Type?.ToString())) { return false; }
            if (this._axisGroup != null && !this._axisGroup.Matches(cache.AxisGroup?.ToString())) { return false; }
            if (this._categoryType != null && !this._categoryType.Matches(cache.CategoryType?.ToString())) { return false; }
            if (this._hasTitle != null && !this._hasTitle.Matches(cache.HasTitle)) { return false; }
            if (this._axisTitle != null && !this._axisTitle.Matches(cache.AxisTitle)) { return false; }
            if (this._minimumScale != null && !this._minimumScale.Matches(cache.MinimumScale)) { return false; }
            if (this._maximumScale != null && !this._maximumScale.Matches(cache.MaximumScale)) { return false; }
            if (this._scaleType != null && !this._scaleType.Matches(cache.ScaleType?.ToString())) { return false; }
            if (this._reversePlotOrder != null && !this._reversePlotOrder.Matches(cache.ReversePlotOrder)) { return false; }

            if (this._or != null)
            {
                bool atLeastOneMatched = false;
                foreach (CompiledChartAxisWhere chartWhere in this._or)
                {
                    if (chartWhere != null && chartWhere.Matches(cache))
                    {
                        atLeastOneMatched = true;
                        break;
                    }
                }
                if (!atLeastOneMatched) { return false; }
            };

            if (this._and != null)
            {
                foreach (CompiledChartAxisWhere chartWhere in this._and)
                {
                    // Null $and entries are skipped, so an $and that is empty or holds only nulls
                    // imposes no condition.
                    if (chartWhere != null && !chartWhere.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // The axis fails when the single $not sub-filter would accept it.
            if (this._not != null && this._not.Matches(cache)) { return false; }

            return true;
        }
#pragma warning restore IDE0044 // Add readonly modifier
#pragma warning restore IDE0069 // Disposable fields should be disposed
    }
}

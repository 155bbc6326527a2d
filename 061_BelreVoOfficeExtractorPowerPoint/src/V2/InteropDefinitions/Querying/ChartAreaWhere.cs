using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying{
    /// <summary>
    /// The query object used to find a chartArea by various properties or logical combinations of these properties.
    /// </summary>
    public class ChartAreaWhere : global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode{
        /// <summary>
        /// Predicate to apply to the top property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate Top{get;set;}

        /// <summary>
        /// Predicate to apply to the left property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate Left{get;set;}

        /// <summary>
        /// Predicate to apply to the width property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate Width{get;set;}

        /// <summary>
        /// Predicate to apply to the height property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate Height{get;set;}

        /// <summary>
        /// Subquery to handle an or, containing an array of ChartAreaWhere queries.
        /// </summary>
        [JsonProperty("$or")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.ChartAreaWhere[] Or{get;set;}

        /// <summary>
        /// Subquery to handle an and, containing an array of ChartAreaWhere queries.
        /// </summary>
        [JsonProperty("$and")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.ChartAreaWhere[] And{get;set;}

        /// <summary>
        /// Subquery to handle a not, containing a ChartAreaWhere query.
        /// </summary>
        [JsonProperty("$not")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.ChartAreaWhere Not{get;set;}

        /// <summary>
        /// Any extra properties that were not defined in this query object's definition.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Only Or, And and Not children are yielded; the four double predicates are leaves and
        /// never appear here.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null)
                    {
                        // Paths keep the original array position, so null entries leave gaps in
                        // the numbering.
                        yield return ($"$or[{i}]", Or[i]);
                    }
                }
            }
            if (And != null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null)
                    {
                        yield return ($"$and[{i}]", And[i]);
                    }
                }
            }
            if (Not != null)
            {
                yield return ($"$not", Not);
            }
        }
    }

    /// <summary>
    /// A compiled version of ChartAreaWhere.
    /// </summary>
    public sealed class CompiledChartAreaWhere{
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate _top;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate _left;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate _width;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate _height;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere[] _or;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere[] _and;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere _not;

        private CompiledChartAreaWhere(
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate top,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate left,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate width,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.DoublePredicate height,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere[] or,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere[] and,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledChartAreaWhere not)
        {
            _top = top;
            _left = left;
            _width = width;
            _height = height;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compile a ChartAreaWhere into a CompiledChartAreaWhere.
        /// </summary>
        /// <param name="where">The where to build off of.</param>
        public static CompiledChartAreaWhere From(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.ChartAreaWhere where)
        {
            // A null query compiles to null so that absent Not subqueries and null array entries
            // mean "no restriction".
            if (where == null)
            {
                return null;
            }
            // Double predicates need no compiled form and are stored as given; only the
            // combinators recurse through From.
            return new CompiledChartAreaWhere(
                where.Top,
                where.Left,
                where.Width,
                where.Height,
                where.Or != null ? Array.ConvertAll(where.Or, (w => From(w))) : null,
                where.And != null ? Array.ConvertAll(where.And, (w => From(w))) : null,
                From(where.Not));
        }

        /// <summary>
        /// Evaluates whether or not the given index matches the restrictions of this query,
        /// taking into consideration only combinational indexes.
        /// </summary>
        /// <param name="index">The index of the ChartArea to evaluate.</param>
        public bool MatchesIndex(int index)
        {
            // Only Or and And are walked; the Top, Left, Width and Height predicates and Not never
            // affect the index result.
            if (_or != null)
            {
                var matched = false;
                foreach (var item in _or)
                {
                    if (item != null && item.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }
                // An empty Or array, or one holding only nulls, leaves matched false and rejects
                // every index.
                if (!matched)
                {
                    return false;
                }
            }
            // Null And entries are skipped, so an And made only of nulls accepts every index.
            if (_and != null)
            {
                foreach (var item in _and)
                {
                    if (item != null && !item.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Evaluates whether or not the given cache matches the restrictions of this query.
        /// </summary>
        /// <param name="cache">The cache of the ChartArea to evaluate.</param>
        public bool Matches(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedChartArea cache)
        {
            // Property predicates are checked in declaration order and the first failure returns
            // false, before any nested query is evaluated.
            if (_top != null && !_top.Matches(cache.Top))
            {
                return false;
            }
            if (_left != null && !_left.Matches(cache.Left))
            {
                return false;
            }
            if (_width != null && !_width.Matches(cache.Width))
            {
                return false;
            }
            if (_height != null && !_height.Matches(cache.Height))
            {
                return false;
            }
            // Or passes when at least one non-null child matches; an empty Or array always fails.
            if (_or != null)
            {
                var matched = false;
                foreach (var item in _or)
                {
                    if (item != null && item.Matches(cache))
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
            // Every non-null And child must match; an empty And array imposes nothing.
            if (_and != null)
            {
                foreach (var item in _and)
                {
                    if (item != null && !item.Matches(cache))
                    {
                        return false;
                    }
                }
            }
            // Not inverts its subquery, so an unrestricted Not rejects every chart area, while a
            // null Not adds no restriction.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }
            return true;
        }
    }
}

using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying{
    /// <summary>
    /// The query object used to find a cellBorder by various properties or logical combinations of these properties.
    /// </summary>
    public class CellBorderWhere : global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode{
        /// <summary>
        /// Predicate to apply to the type property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Type{get;set;}

        /// <summary>
        /// Subquery to apply to the LineFormat field.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.LineFormatWhere LineFormat{get;set;}

        /// <summary>
        /// Subquery to handle an or, containing an array of CellBorderWhere queries.
        /// </summary>
        [JsonProperty("$or")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CellBorderWhere[] Or{get;set;}

        /// <summary>
        /// Subquery to handle an and, containing an array of CellBorderWhere queries.
        /// </summary>
        [JsonProperty("$and")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CellBorderWhere[] And{get;set;}

        /// <summary>
        /// Subquery to handle a not, containing a CellBorderWhere query.
        /// </summary>
        [JsonProperty("$not")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CellBorderWhere Not{get;set;}

        /// <summary>
        /// Any extra properties that were not defined in this query object's definition.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Unlike the property predicates, the LineFormat subquery is a child node and is yielded
        /// first under the path "lineFormat", ahead of Or, And and Not.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (LineFormat != null)
            {
                yield return ($"lineFormat", LineFormat);
            }
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null)
                    {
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
    /// A compiled version of CellBorderWhere.
    /// </summary>
    public sealed class CompiledCellBorderWhere{
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _type;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledLineFormatWhere _lineFormat;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere[] _or;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere[] _and;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere _not;

        private CompiledCellBorderWhere(
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate type,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledLineFormatWhere lineFormat,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere[] or,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere[] and,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCellBorderWhere not)
        {
            _type = type;
            _lineFormat = lineFormat;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compile a CellBorderWhere into a CompiledCellBorderWhere.
        /// </summary>
        /// <param name="where">The where to build off of.</param>
        public static CompiledCellBorderWhere From(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CellBorderWhere where)
        {
            if (where == null)
            {
                return null;
            }
            // The LineFormat subquery is compiled by CompiledLineFormatWhere.From, so a null
            // LineFormat becomes a null field and adds no restriction.
            return new CompiledCellBorderWhere(
                where.Type != null ? new CompiledStringPredicate(where.Type) : null,
                CompiledLineFormatWhere.From(where.LineFormat),
                where.Or != null ? Array.ConvertAll(where.Or, (w => From(w))) : null,
                where.And != null ? Array.ConvertAll(where.And, (w => From(w))) : null,
                From(where.Not));
        }

        /// <summary>
        /// Evaluates whether or not the given index matches the restrictions of this query,
        /// taking into consideration only combinational indexes.
        /// </summary>
        /// <param name="index">The index of the CellBorder to evaluate.</param>
        public bool MatchesIndex(int index)
        {
            // Only Or and And are walked here; Type, LineFormat and Not never reject an index.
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
                // An empty Or array, or one holding only nulls, rejects every index.
                if (!matched)
                {
                    return false;
                }
            }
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
        /// <param name="cache">The cache of the CellBorder to evaluate.</param>
        public bool Matches(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedCellBorder cache)
        {
            // A missing Type is passed to the string predicate as null rather than skipped, so
            // that predicate decides how an absent type matches.
            if (_type != null && !_type.Matches(cache.Type.HasValue ? cache.Type.ToString() : null))
            {
                return false;
            }
            // When a LineFormat subquery is present, a cell border with no line format fails
            // outright instead of being compared.
            if (_lineFormat != null)
            {
                var property = cache.LineFormat;
                if (property == null)
                {
                    return false;
                }
                if (!_lineFormat.Matches(property))
                {
                    return false;
                }
            }
            // Or, And and Not are checked only after Type and LineFormat have passed.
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
                // An Or whose non-null children all fail, or that is empty, rejects the cell
                // border.
                if (!matched)
                {
                    return false;
                }
            }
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
            // A Not with no restrictions matches everything and so rejects every cell border.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }
            return true;
        }
    }
}

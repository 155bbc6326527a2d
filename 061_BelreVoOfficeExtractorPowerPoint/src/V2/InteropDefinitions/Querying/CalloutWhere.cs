/*
 * Defines a JSON query tree for callouts and a compiled form that tests cached callouts against
 * it. CalloutWhere holds one optional predicate per callout property plus "$or", "$and" and "$not"
 * subqueries, and collects any unrecognised JSON keys in UnknownProperties. Its GetChildren
 * exposes the nested subqueries, each with a path label. CompiledCalloutWhere.From walks the same
 * tree recursively into an immutable copy. During that walk it wraps the three string predicates
 * in CompiledStringPredicate and passes the bool and float predicates through unchanged. Matches
 * then checks a cached callout against every set constraint, and MatchesIndex checks only the
 * "$or"/"$and" structure against an index.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying{
    /// <summary>
    /// The query object used to find a callout by various properties or logical combinations of these properties.
    /// </summary>
    public class CalloutWhere : global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.IQueryNode{
        /// <summary>
        /// Predicate to apply to the accent property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate Accent{get;set;}

        /// <summary>
        /// Predicate to apply to the angle property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Angle{get;set;}

        /// <summary>
        /// Predicate to apply to the autoAttach property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate AutoAttach{get;set;}

        /// <summary>
        /// Predicate to apply to the autoLength property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate AutoLength{get;set;}

        /// <summary>
        /// Predicate to apply to the border property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate Border{get;set;}

        /// <summary>
        /// Predicate to apply to the drop property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate Drop{get;set;}

        /// <summary>
        /// Predicate to apply to the dropType property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate DropType{get;set;}

        /// <summary>
        /// Predicate to apply to the gap property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate Gap{get;set;}

        /// <summary>
        /// Predicate to apply to the length property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate Length{get;set;}

        /// <summary>
        /// Predicate to apply to the type property.
        /// </summary>
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.StringPredicate Type{get;set;}

        /// <summary>
        /// Subquery to handle an or, containing an array of CalloutWhere queries.
        /// </summary>
        [JsonProperty("$or")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CalloutWhere[] Or{get;set;}

        /// <summary>
        /// Subquery to handle an and, containing an array of CalloutWhere queries.
        /// </summary>
        [JsonProperty("$and")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CalloutWhere[] And{get;set;}

        /// <summary>
        /// Subquery to handle a not, containing a CalloutWhere query.
        /// </summary>
        [JsonProperty("$not")]
        public global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CalloutWhere Not{get;set;}

        /// <summary>
        /// Any extra properties that were not defined in this query object's definition.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields the "$or" entries first, then the "$and" entries, then "$not". Null array
        /// elements are skipped, but their index is still used in the label, so each label matches
        /// the JSON array position. For example, Or = [a, null, b] yields "$or[0]" for a and
        /// "$or[2]" for b.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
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
    /// A compiled version of CalloutWhere.
    /// </summary>
    public sealed class CompiledCalloutWhere{
        /// <summary>
        /// A null field means that property is not constrained. The angle, dropType and type
        /// predicates are held in compiled string form, while the bool and float predicates are the
        /// objects taken from the source query.
        /// </summary>
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _accent;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _angle;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _autoAttach;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _autoLength;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate _border;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate _drop;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _dropType;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate _gap;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate _length;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate _type;
        /// <summary>
        /// The subquery arrays keep the source array length and may contain null entries; both
        /// Matches and MatchesIndex skip those entries.
        /// </summary>
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere[] _or;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere[] _and;
        private readonly global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere _not;

        /// <summary>
        /// The constructor is private, so instances come only from From, which compiles the string
        /// predicates before passing them in.
        /// </summary>
        private CompiledCalloutWhere(
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate accent,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate angle,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate autoAttach,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate autoLength,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.BoolPredicate border,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate drop,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate dropType,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate gap,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.FloatPredicate length,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates.CompiledStringPredicate type,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere[] or,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere[] and,
            global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CompiledCalloutWhere not)
        {
            _accent = accent;
            _angle = angle;
            _autoAttach = autoAttach;
            _autoLength = autoLength;
            _border = border;
            _drop = drop;
            _dropType = dropType;
            _gap = gap;
            _length = length;
            _type = type;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compile a CalloutWhere into a CompiledCalloutWhere.
        /// </summary>
        /// <param name="where">The where to build off of.</param>
        public static CompiledCalloutWhere From(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying.CalloutWhere where)
        {
            // Returning null for a null query lets From(where.Not) and the array conversions below
            // produce null, which the evaluators treat as "no constraint" or as a skipped entry.
            if (where == null)
            {
                return null;
            }
            // Array.ConvertAll compiles each "$or"/"$and" element by calling From recursively, so
            // nested trees of any depth are compiled in one pass, and a null element becomes a
            // null entry at the same index.
            return new CompiledCalloutWhere(
                where.Accent,
                where.Angle != null ? new CompiledStringPredicate(where.Angle) : null,
                where.AutoAttach,
                where.AutoLength,
                where.Border,
                where.Drop,
                where.DropType != null ? new CompiledStringPredicate(where.DropType) : null,
                where.Gap,
                where.Length,
                where.Type != null ? new CompiledStringPredicate(where.Type) : null,
                where.Or != null ? Array.ConvertAll(where.Or, (w => From(w))) : null,
                where.And != null ? Array.ConvertAll(where.And, (w => From(w))) : null,
                From(where.Not));
        }

        /// <summary>
        /// Evaluates whether or not the given index matches the restrictions of this query,
        /// taking into consideration only combinational indexes.
        /// </summary>
        /// <param name="index">The index of the Callout to evaluate.</param>
        public bool MatchesIndex(int index)
        {
            // Ignores every field predicate and "$not" and looks only at the nested "$or"/"$and"
            // structure. A node with neither array returns true. An "$or" that is empty or holds
            // only nulls leaves matched false and returns false; an empty "$and" returns true.
            if (_or != null)
            {
                var matched = false;
                foreach (var item in _or)
                {
                    // The loop stops at the first branch that matches the index, so later branches
                    // are not evaluated.
                    if (item != null && item.MatchesIndex(index))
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
            if (_and != null)
            {
                foreach (var item in _and)
                {
                    // A null entry is skipped rather than failing the conjunction. Only a non-null
                    // branch that rejects the index ends the check.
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
        /// <param name="cache">The cache of the Callout to evaluate.</param>
        public bool Matches(global::BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.ICachedCallout cache)
        {
            // Checks run in a fixed order and return on the first failure, so later predicates and
            // subqueries are not evaluated. The cache is read as soon as any field predicate is
            // set, so a null cache is only tolerated by a query that sets no field predicates.
            if (_accent != null && !_accent.Matches(cache.Accent))
            {
                return false;
            }
            // Angle is nullable. When it has a value, the predicate receives that value's ToString
            // text; when it is absent, the predicate receives null, so the string predicate
            // decides how a missing angle is judged.
            if (_angle != null && !_angle.Matches(cache.Angle.HasValue ? cache.Angle.ToString() : null))
            {
                return false;
            }
            if (_autoAttach != null && !_autoAttach.Matches(cache.AutoAttach))
            {
                return false;
            }
            if (_autoLength != null && !_autoLength.Matches(cache.AutoLength))
            {
                return false;
            }
            if (_border != null && !_border.Matches(cache.Border))
            {
                return false;
            }
            // The float predicates receive the cached value directly, with no string conversion.
            if (_drop != null && !_drop.Matches(cache.Drop))
            {
                return false;
            }
            // DropType is converted the same way as Angle: its value's text when present,
            // otherwise null.
            if (_dropType != null && !_dropType.Matches(cache.DropType.HasValue ? cache.DropType.ToString() : null))
            {
                return false;
            }
            if (_gap != null && !_gap.Matches(cache.Gap))
            {
                return false;
            }
            if (_length != null && !_length.Matches(cache.Length))
            {
                return false;
            }
            // Type is converted the same way: its text when present, otherwise null.
            if (_type != null && !_type.Matches(cache.Type.HasValue ? cache.Type.ToString() : null))
            {
                return false;
            }
            // At least one non-null "$or" branch must match the whole cache. An empty or all-null
            // "$or" rejects every cache, because matched stays false.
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
            // Every non-null "$and" branch must match, and an empty "$and" adds no constraint.
            // Each branch applies its own field predicates and nested logic to the same cache.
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
            // "$not" rejects the cache when its subquery matches. For example, a "$not" holding
            // only Border = true rejects callouts whose Border matches true.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }
            // Reached only when every set constraint has passed. A query with all fields null
            // therefore matches any cache.
            return true;
        }
    }
}

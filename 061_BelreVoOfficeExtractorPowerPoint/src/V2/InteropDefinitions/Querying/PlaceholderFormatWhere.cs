/*
 * Defines a filter over placeholder format properties, bound from JSON, and compiles it into a
 * matcher. PlaceholderFormatWhere holds string predicates for Type, Name and ContainedType plus
 * $or/$and/$not branches of its own type. CompiledPlaceholderFormatWhere.From converts it once,
 * wrapping each string predicate in CompiledStringPredicate and compiling the branches
 * recursively. Matches checks the field predicates and then the branches in order, returning false
 * at the first failure.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class PlaceholderFormatWhere : IQueryNode
    {
        public StringPredicate? Type { get; set; }
        public StringPredicate? Name { get; set; }
        public StringPredicate? ContainedType { get; set; }

        [JsonProperty("$or")]
        public PlaceholderFormatWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public PlaceholderFormatWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public PlaceholderFormatWhere? Not { get; set; }

        /// <summary>
        /// Collects JSON keys that have no matching property rather than discarding them.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Only the branch nodes are children; the string predicates are leaves and are not
        /// yielded. Labels keep the original array index and skip null entries.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or != null)
                for (var i = 0; i < Or.Length; i++)
                    if (Or[i] != null!)
                        yield return ($"$or[{i}]", Or[i]);
            if (And != null)
                for (var i = 0; i < And.Length; i++)
                    if (And[i] != null!)
                        yield return ($"$and[{i}]", And[i]);
            if (Not != null)
                yield return ("$not", Not);
        }
    }

    /// <summary>
    /// Compiled counterpart of PlaceholderFormatWhere with readonly fields, built only through
    /// From.
    /// </summary>
    public sealed class CompiledPlaceholderFormatWhere
    {
        private readonly CompiledStringPredicate? _type;
        private readonly CompiledStringPredicate? _name;
        private readonly CompiledStringPredicate? _containedType;

        private readonly CompiledPlaceholderFormatWhere[]? _or;
        private readonly CompiledPlaceholderFormatWhere[]? _and;
        private readonly CompiledPlaceholderFormatWhere? _not;

        private CompiledPlaceholderFormatWhere(CompiledStringPredicate? type, CompiledStringPredicate? name, CompiledStringPredicate? containedType, CompiledPlaceholderFormatWhere[]? or, CompiledPlaceholderFormatWhere[]? and, CompiledPlaceholderFormatWhere? not)
        {
            _type = type;
            _name = name;
            _containedType = containedType;

            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Null input yields null; null entries in Or or And stay null after conversion and are
        /// skipped when matching.
        /// </summary>
        public static CompiledPlaceholderFormatWhere? From(PlaceholderFormatWhere? where)
        {
            if (where == null)
                return null;

            return new CompiledPlaceholderFormatWhere(
                type: where.Type != null ? new CompiledStringPredicate(where.Type) : null,
                name: where.Name != null ? new CompiledStringPredicate(where.Name) : null,
                containedType: where.ContainedType != null ?  new CompiledStringPredicate(where.ContainedType) : null,
                or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)!) : null,
                and: where.And != null ? Array.ConvertAll(where.And, w => From(w)!) : null,
                not: From(where.Not));
        }

        /// <summary>
        /// Considers only $or and $and; $not and the field predicates play no part, so a node
        /// without branches matches any index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (this._or != null)
            {
                var matchedOr = false;
                foreach (var subWhere in this._or)
                    if (subWhere != null && subWhere.MatchesIndex(index))
                    {
                        matchedOr = true;
                        break;
                    }

                if (!matchedOr)
                    return false;
            }

            if (this._and != null)
            {
                foreach (var subWhere in this._and)
                    if (subWhere != null && !subWhere.MatchesIndex(index))
                        return false;
            }

            return true;
        }

        public bool Matches(ICachedPlaceholderFormat cache)
        {
            // Type and ContainedType are converted to strings before comparison, so the string
            // predicate receives null when the cache holds no value.
            if (_type != null && !_type.Matches(cache.Type?.ToString()))
                return false;
            if (_name != null && !_name.Matches(cache.Name))
                return false;
            if (_containedType != null && !_containedType.Matches(cache.ContainedType?.ToString()))
                return false;

            // At least one non-null $or entry must match; Or = [] or Or = [null] rejects every
            // placeholder.
            if (this._or != null)
            {
                var matchedOr = false;
                foreach (var subWhere in this._or)
                    if (subWhere != null && subWhere.Matches(cache))
                    {
                        matchedOr = true;
                        break;
                    }

                if (!matchedOr)
                    return false;
            }

            // All non-null $and entries must match; an empty list adds no condition.
            if (this._and != null)
            {
                foreach (var subWhere in this._and)
                    if (subWhere != null && !subWhere.Matches(cache))
                        return false;
            }

            // The placeholder is rejected when the $not sub-filter as a whole matches.
            if (this._not != null && this._not.Matches(cache))
                return false;

            return true;
        }
    }
}

/*
 * Lets a query select presentation fonts by name and embedded flag, combined through
 * $or/$and/$not, and compiles that tree, bound from JSON, into a matcher.
 * CompiledPresentationFontWhere.From wraps the Name predicate in a CompiledStringPredicate, keeps
 * the Embedded predicate as it is, and compiles the branches recursively. Matches then tests an
 * ICachedPresentationFont, checking the field predicates first and the branches after, and stops
 * at the first failure.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class PresentationFontWhere : IQueryNode
    {
        public StringPredicate? Name { get; set; }
        public BoolPredicate? Embedded { get; set; }

        [JsonProperty("$or")]
        public PresentationFontWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public PresentationFontWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public PresentationFontWhere? Not { get; set; }

        /// <summary>
        /// Holds JSON keys that match no property instead of dropping them.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields only branch nodes, labelled by their original array index, and skips null
        /// entries, so And = [null, a] yields just $and[1].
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

    public sealed class CompiledPresentationFontWhere
    {
        private readonly CompiledStringPredicate? _name;
        private readonly BoolPredicate? _embedded;

        private readonly CompiledPresentationFontWhere[]? _or;
        private readonly CompiledPresentationFontWhere[]? _and;
        private readonly CompiledPresentationFontWhere? _not;

        private CompiledPresentationFontWhere(CompiledStringPredicate? name, BoolPredicate? embedded, CompiledPresentationFontWhere[]? or, CompiledPresentationFontWhere[]? and, CompiledPresentationFontWhere? not)
        {
            _name = name;
            _embedded = embedded;

            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Null input gives null, and null entries inside Or or And stay null, which the match
        /// methods skip.
        /// </summary>
        public static CompiledPresentationFontWhere? From(PresentationFontWhere? where)
        {
            if (where == null)
                return null;

            return new CompiledPresentationFontWhere(
                name: where.Name != null ? new CompiledStringPredicate(where.Name) : null,
                embedded: where.Embedded,
                or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)!) : null,
                and: where.And != null ? Array.ConvertAll(where.And, w => From(w)!) : null,
                not: From(where.Not));
        }

        /// <summary>
        /// Only $or and $and are evaluated here; with neither set, any index matches regardless of
        /// Name, Embedded or $not.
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

        public bool Matches(ICachedPresentationFont cache)
        {
            // A null predicate field sets no condition on that property.
            if (_name != null && !_name.Matches(cache.Name))
                return false;
            if (_embedded != null && !_embedded.Matches(cache.Embedded))
                return false;

            // Needs one matching non-null $or entry; an empty array or one of only nulls rejects
            // the font.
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

            // Each non-null $and entry must match; an empty array passes.
            if (this._and != null)
            {
                foreach (var subWhere in this._and)
                    if (subWhere != null && !subWhere.Matches(cache))
                        return false;
            }

            // The font is rejected when the whole $not sub-filter matches it.
            if (this._not != null && this._not.Matches(cache))
                return false;

            return true;
        }
    }
}

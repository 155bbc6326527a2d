/*
 * Defines the JSON shape of a connector-format filter and its compiled, evaluable form.
 * Newtonsoft.Json fills ConnectorFormatWhere, mapping $or, $and and $not to the logical branches
 * and collecting unrecognized keys in UnknownProperties. GetChildren exposes the nested query
 * nodes with path labels for callers that walk the tree. CompiledConnectorFormatWhere.From turns
 * that object into a readonly tree, handing the begin and end shape filters to CompiledShapeWhere.
 * Matches then evaluates that tree against an ICachedConnectorFormat.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
/// <summary>
/// Every property is optional, and a property left null places no constraint once compiled.
/// </summary>
public class ConnectorFormatWhere : IQueryNode
    {
        public StringPredicate? Type { get; set; }

        public BoolPredicate? BeginConnected { get; set; }

        public IntPredicate? BeginConnectionSite { get; set; }

        public BoolPredicate? EndConnected { get; set; }

        public IntPredicate? EndConnectionSite { get; set; }

        public ShapeWhere? BeginConnectedShape { get; set; }

        public ShapeWhere? EndConnectedShape { get; set; }

        [JsonProperty("$or")]
        public ConnectorFormatWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public ConnectorFormatWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public ConnectorFormatWhere? Not { get; set; }

        /// <summary>
        /// Newtonsoft.Json stores any JSON key that matches no property here instead of discarding
        /// it, so misspelled filter keys stay visible in this dictionary.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields only members that are themselves query nodes, in a fixed order: the two shape
        /// filters, the $or entries, the $and entries, then $not. Scalar predicates such as Type or
        /// BeginConnected are not children. Labels follow the JSON names, so the third $or entry is
        /// reported as "$or[2]".
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (BeginConnectedShape is not null) yield return ("beginConnectedShape", BeginConnectedShape);
            if (EndConnectedShape is not null) yield return ("endConnectedShape", EndConnectedShape);
            if (Or is not null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    // Null array entries are skipped but the index still advances, so [a, null, b]
                    // yields "$or[0]" and "$or[2]", keeping each element's original position.
                    if (Or[i] is not null) yield return ($"$or[{i}]", Or[i]!);
                }
            }
            if (And is not null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] is not null) yield return ($"$and[{i}]", And[i]!);
                }
            }
            if (Not is not null) yield return ("$not", Not);
        }
    }

    public sealed class CompiledConnectorFormatWhere
    {
        /// <summary>
        /// Only the type predicate is compiled; the bool and int predicates are stored as given and
        /// matched directly.
        /// </summary>
        private readonly CompiledStringPredicate? _type;
        private readonly BoolPredicate? _beginConnected;
        private readonly IntPredicate? _beginConnectionSite;
        private readonly BoolPredicate? _endConnected;
        private readonly IntPredicate? _endConnectionSite;
        private readonly CompiledShapeWhere? _beginConnectedShape;
        private readonly CompiledShapeWhere? _endConnectedShape;
        private readonly CompiledConnectorFormatWhere[]? _or;
        private readonly CompiledConnectorFormatWhere[]? _and;
        private readonly CompiledConnectorFormatWhere? _not;

        private CompiledConnectorFormatWhere(
            CompiledStringPredicate? type,
            BoolPredicate? beginConnected,
            IntPredicate? beginConnectionSite,
            BoolPredicate? endConnected,
            IntPredicate? endConnectionSite,
            CompiledShapeWhere? beginConnectedShape,
            CompiledShapeWhere? endConnectedShape,
            CompiledConnectorFormatWhere[]? or,
            CompiledConnectorFormatWhere[]? and,
            CompiledConnectorFormatWhere? not)
        {
            _type = type;
            _beginConnected = beginConnected;
            _beginConnectionSite = beginConnectionSite;
            _endConnected = endConnected;
            _endConnectionSite = endConnectionSite;
            _beginConnectedShape = beginConnectedShape;
            _endConnectedShape = endConnectedShape;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledConnectorFormatWhere? From(ConnectorFormatWhere? where)
        {
            if (where is null) return null;
            // Arguments follow the constructor order; each nested shape filter goes to
            // CompiledShapeWhere.From as given, null or not.
            return new CompiledConnectorFormatWhere(
                where.Type is null ? null : new CompiledStringPredicate(where.Type),
                where.BeginConnected,
                where.BeginConnectionSite,
                where.EndConnected,
                where.EndConnectionSite,
                CompiledShapeWhere.From(where.BeginConnectedShape),
                CompiledShapeWhere.From(where.EndConnectedShape),
                where.Or is null ? null : Array.ConvertAll(where.Or, w => From(w)!),
                where.And is null ? null : Array.ConvertAll(where.And, w => From(w)!),
                From(where.Not));
        }

        /// <summary>
        /// As in CompiledColorSchemeWhere, only $or and $and are consulted, so a node with neither
        /// returns true for any index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or is not null)
            {
                bool any = false;
                foreach (var child in _or)
                {
                    if (child?.MatchesIndex(index) == true) { any = true; break; }
                }
                if (!any) return false;
            }
            if (_and is not null)
            {
                foreach (var child in _and)
                {
                    if (child?.MatchesIndex(index) == false) return false;
                }
            }
            return true;
        }

        public bool Matches(ICachedConnectorFormat cache)
        {
            // The cached Type is compared through its ToString text, so a query names the value as
            // text; a null Type reaches the predicate as null.
            if (_type is not null && !_type.Matches(cache.Type?.ToString())) return false;
            if (_beginConnected is not null && !_beginConnected.Matches(cache.BeginConnected)) return false;
            if (_beginConnectionSite is not null && !_beginConnectionSite.Matches(cache.BeginConnectionSite)) return false;
            if (_endConnected is not null && !_endConnected.Matches(cache.EndConnected)) return false;
            if (_endConnectionSite is not null && !_endConnectionSite.Matches(cache.EndConnectionSite)) return false;
            // When a connected-shape filter is set, a connector with no shape on that end fails
            // outright instead of being passed to the shape filter.
            if (_beginConnectedShape is not null)
            {
                var bcs = cache.BeginConnectedShape;
                if (bcs is null) return false;
                if (!_beginConnectedShape.Matches(bcs)) return false;
            }
            if (_endConnectedShape is not null)
            {
                var ecs = cache.EndConnectedShape;
                if (ecs is null) return false;
                if (!_endConnectedShape.Matches(ecs)) return false;
            }
            // $or needs at least one child returning exactly true; an empty array rejects and null
            // entries are skipped.
            if (_or is not null)
            {
                bool any = false;
                foreach (var child in _or)
                {
                    if (child?.Matches(cache) == true) { any = true; break; }
                }
                if (!any) return false;
            }
            if (_and is not null)
            {
                foreach (var child in _and)
                {
                    // Only an explicit false from an $and child rejects; null entries are ignored.
                    if (child?.Matches(cache) == false) return false;
                }
            }
            // $not is evaluated last and rejects the node when its branch matches.
            if (_not is not null && _not.Matches(cache)) return false;
            return true;
        }
    }
}

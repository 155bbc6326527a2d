/*
 * Defines query filters for PowerPoint extraction data in two forms. Mutable where-classes are
 * filled by JSON deserialization and use $or, $and and $not combinators. Sealed compiled classes
 * evaluate a filter against a cached item. Each compiled class is built once by its static From,
 * which walks the where-tree recursively, turns string predicates into compiled string predicates
 * and carries the other predicates over unchanged. Matches then tests the leaf predicates first
 * and the combinators after them, returning false at the first failed test. The where-classes
 * expose their nested filters through IQueryNode.GetChildren as labelled pairs, so a walker can
 * report a path for each node.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    using Querying = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

    /// <summary>
    /// Evaluated form of a document property filter. An unset (null) field places no constraint, so
    /// an instance with every field null matches every property.
    /// </summary>
    public sealed class CompiledDocumentPropertyWhere
    {
        private readonly Querying.Predicates.CompiledStringPredicate _name;
        private readonly Querying.Predicates.CompiledStringPredicate _type;
        private readonly Querying.Predicates.CompiledStringPredicate _stringValue;
        /// <summary>
        /// Non-string predicates are taken over from the source filter without compilation.
        /// </summary>
        private readonly Querying.Predicates.DoublePredicate _floatValue;
        private readonly Querying.Predicates.IntPredicate _numberValue;
        private readonly Querying.Predicates.BoolPredicate _booleanValue;
        private readonly Querying.Predicates.DateTimePredicate _dateValue;
        /// <summary>
        /// Children of $or and $and. An entry is null when the source array held null, and the
        /// match loops skip such entries.
        /// </summary>
        private readonly CompiledDocumentPropertyWhere[] _or;
        private readonly CompiledDocumentPropertyWhere[] _and;
        /// <summary>
        /// Negated sub-filter: a property that matches it is rejected.
        /// </summary>
        private readonly CompiledDocumentPropertyWhere _not;

        private CompiledDocumentPropertyWhere(
            Querying.Predicates.CompiledStringPredicate name,
            Querying.Predicates.CompiledStringPredicate type,
            Querying.Predicates.CompiledStringPredicate stringValue,
            Querying.Predicates.DoublePredicate floatValue,
            Querying.Predicates.IntPredicate numberValue,
            Querying.Predicates.BoolPredicate booleanValue,
            Querying.Predicates.DateTimePredicate dateValue,
            CompiledDocumentPropertyWhere[] or,
            CompiledDocumentPropertyWhere[] and,
            CompiledDocumentPropertyWhere not)
        {
            _name = name;
            _type = type;
            _stringValue = stringValue;
            _floatValue = floatValue;
            _numberValue = numberValue;
            _booleanValue = booleanValue;
            _dateValue = dateValue;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for a null filter, which lets the recursion below pass a missing Not or a
        /// null array entry straight through. Each child is compiled by this same method, so one
        /// call compiles the whole tree and later matching needs no further conversion.
        /// </summary>
        public static CompiledDocumentPropertyWhere From(DocumentPropertyWhere where)
        {
            if (where == null) return null;
            return new CompiledDocumentPropertyWhere(where.Name != null ? new Querying.Predicates.CompiledStringPredicate(where.Name) : null, where.Type != null ? new Querying.Predicates.CompiledStringPredicate(where.Type) : null, where.StringValue != null ? new Querying.Predicates.CompiledStringPredicate(where.StringValue) : null, where.FloatValue, where.NumberValue, where.BooleanValue, where.DateValue, where.Or != null ? Array.ConvertAll(where.Or, (DocumentPropertyWhere w) =>
            {
                return From(w);
            }) : null, where.And != null ? Array.ConvertAll(where.And, (DocumentPropertyWhere w) =>
            {
                return From(w);
            }) : null, From(where.Not));
        }

        /// <summary>
        /// Evaluates only the $or and $and structure for a position, ignoring every leaf predicate
        /// and $not, so a node without combinators returns true for any index. Example: with Or
        /// holding two leaf-only nodes, the first returns true and the loop stops. With an empty or
        /// all-null Or array, matchedOr stays false and the result is false.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledDocumentPropertyWhere item in _or)
                {
                    if (item != null && item.MatchesIndex(index))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                // An $or with no matching non-null entry fails the whole node, and an empty array
                // counts as no match.
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledDocumentPropertyWhere item2 in _and)
                {
                    // Null $and entries are skipped, so they never cause a failure, and an empty
                    // $and array passes.
                    if (item2 != null && !item2.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Tests a cached property against every set condition in a fixed order, leaf predicates
        /// first and combinators last. It returns false at the first failure, so later predicates
        /// are not evaluated. Example: take Name set and Or = [{StringValue A}, {StringValue B}],
        /// and a property whose name matches and whose string value is B. The first Or entry fails,
        /// the second matches, And and Not are null, and the result is true.
        /// </summary>
        public bool Matches(ICachedDocumentProperty cache)
        {
            if (_name != null && !_name.Matches(cache.Name)) return false;
            if (_type != null)
            {
                Querying.Predicates.CompiledStringPredicate type = _type;
                DocumentPropertyType? type2 = cache.Type;
                // The type is compared by its enum member name from ToString. A property with no
                // type is passed as null, which leaves the string predicate to decide how null is
                // treated.
                if (!type.Matches((!type2.HasValue) ? null : type2.GetValueOrDefault().ToString()))
                {
                    return false;
                }
            }
            // Each remaining leaf predicate is compared with the matching cached value; a null
            // predicate is skipped and leaves that value unconstrained.
            if (_stringValue != null && !_stringValue.Matches(cache.StringValue)) return false;
            if (_floatValue != null && !_floatValue.Matches(cache.FloatValue)) return false;
            if (_numberValue != null && !_numberValue.Matches(cache.NumberValue)) return false;
            if (_booleanValue != null && !_booleanValue.Matches(cache.BooleanValue)) return false;
            if (_dateValue != null && !_dateValue.Matches(cache.DateValue)) return false;
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledDocumentPropertyWhere item in _or)
                {
                    if (item != null && item.Matches(cache))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledDocumentPropertyWhere item2 in _and)
                {
                    if (item2 != null && !item2.Matches(cache))
                    {
                        return false;
                    }
                }
            }
            // Applied last: the property is rejected only if the negated filter matches, so a null
            // $not never excludes anything.
            if (_not != null && _not.Matches(cache)) return false;
            return true;
        }
    }

    /// <summary>
    /// Deserialized filter for an extra color entry. Rgb is a leaf condition, and the three
    /// combinator properties are read from the JSON keys $or, $and and $not.
    /// </summary>
    public class ExtraColorWhere : Querying.IQueryNode
    {
        public Querying.Predicates.StringPredicate Rgb
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$or")]
        public ExtraColorWhere[] Or
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$and")]
        public ExtraColorWhere[] And
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$not")]
        public ExtraColorWhere Not
        {
            get; set;
        }

        /// <summary>
        /// Collects JSON properties that match no declared member, keyed by their names, instead of
        /// dropping them.
        /// </summary>
        [Newtonsoft.Json.JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties
        {
            get; set;
        }

        /// <summary>
        /// Yields the nested filter nodes with a path label, skipping null entries but keeping the
        /// original array index in the label, so Or = [null, x] yields only ("$or[1]", x). Leaf
        /// predicates such as Rgb are not children. The order is all $or entries, then $and, then
        /// $not.
        /// </summary>
        System.Collections.Generic.IEnumerable<System.ValueTuple<string, Querying.IQueryNode>> Querying.IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null) yield return ("$or[" + i + "]", Or[i]);
                }
            }
            if (And != null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null) yield return ("$and[" + i + "]", And[i]);
                }
            }
            if (Not != null) yield return ("$not", Not);
        }
    }

    /// <summary>
    /// Compiled counterpart of ExtraColorWhere, built with From and evaluated with Matches like the
    /// document property filter, with Rgb as its only leaf condition.
    /// </summary>
    public sealed class CompiledExtraColorWhere
    {
        private readonly Querying.Predicates.CompiledStringPredicate _rgb;
        private readonly CompiledExtraColorWhere[] _or;
        private readonly CompiledExtraColorWhere[] _and;
        private readonly CompiledExtraColorWhere _not;

        private CompiledExtraColorWhere(
            Querying.Predicates.CompiledStringPredicate rgb,
            CompiledExtraColorWhere[] or,
            CompiledExtraColorWhere[] and,
            CompiledExtraColorWhere not)
        {
            _rgb = rgb;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Null in, null out. Rgb becomes a compiled string predicate, and the combinators are
        /// compiled recursively, with null entries staying null.
        /// </summary>
        public static CompiledExtraColorWhere From(ExtraColorWhere where)
        {
            if (where == null) return null;
            return new CompiledExtraColorWhere(where.Rgb != null ? new Querying.Predicates.CompiledStringPredicate(where.Rgb) : null, where.Or != null ? Array.ConvertAll(where.Or, (ExtraColorWhere w) =>
            {
                return From(w);
            }) : null, where.And != null ? Array.ConvertAll(where.And, (ExtraColorWhere w) =>
            {
                return From(w);
            }) : null, From(where.Not));
        }

        /// <summary>
        /// Checks only the combinator structure. Rgb and $not are not consulted, so a node with
        /// neither $or nor $and matches any index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledExtraColorWhere item in _or)
                {
                    if (item != null && item.MatchesIndex(index))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledExtraColorWhere item2 in _and)
                {
                    if (item2 != null && !item2.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Rgb is tested first. Then at least one non-null $or entry must match and every non-null
        /// $and entry must match, and a matching $not rejects the item.
        /// </summary>
        public bool Matches(ICachedExtraColor cache)
        {
            if (_rgb != null && !_rgb.Matches(cache.Rgb)) return false;
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledExtraColorWhere item in _or)
                {
                    if (item != null && item.Matches(cache))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledExtraColorWhere item2 in _and)
                {
                    if (item2 != null && !item2.Matches(cache))
                    {
                        return false;
                    }
                }
            }
            if (_not != null && _not.Matches(cache)) return false;
            return true;
        }
    }

    /// <summary>
    /// Deserialized filter for a reference to an extracted presentation, with string conditions on
    /// FullName and OpenPresentationId plus the $or, $and and $not combinators.
    /// </summary>
    public class ExtractedPresentationRefWhere : Querying.IQueryNode
    {
        public Querying.Predicates.StringPredicate FullName
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate OpenPresentationId
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$or")]
        public ExtractedPresentationRefWhere[] Or
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$and")]
        public ExtractedPresentationRefWhere[] And
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$not")]
        public ExtractedPresentationRefWhere Not
        {
            get; set;
        }

        /// <summary>
        /// Unmatched JSON keys land here with their raw token values.
        /// </summary>
        [Newtonsoft.Json.JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties
        {
            get; set;
        }

        /// <summary>
        /// Uses the same labelling as the other filters: only combinator children are yielded, null
        /// entries are skipped, and indexes stay as in the source array.
        /// </summary>
        System.Collections.Generic.IEnumerable<System.ValueTuple<string, Querying.IQueryNode>> Querying.IQueryNode.GetChildren()
        {
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null) yield return ("$or[" + i + "]", Or[i]);
                }
            }
            if (And != null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null) yield return ("$and[" + i + "]", And[i]);
                }
            }
            if (Not != null) yield return ("$not", Not);
        }
    }

    /// <summary>
    /// Compiled presentation reference filter. Both leaf fields are compiled string predicates, and
    /// a null field places no constraint.
    /// </summary>
    public sealed class CompiledExtractedPresentationRefWhere
    {
        private readonly Querying.Predicates.CompiledStringPredicate _fullName;
        private readonly Querying.Predicates.CompiledStringPredicate _openPresentationId;
        private readonly CompiledExtractedPresentationRefWhere[] _or;
        private readonly CompiledExtractedPresentationRefWhere[] _and;
        private readonly CompiledExtractedPresentationRefWhere _not;

        private CompiledExtractedPresentationRefWhere(
            Querying.Predicates.CompiledStringPredicate fullName,
            Querying.Predicates.CompiledStringPredicate openPresentationId,
            CompiledExtractedPresentationRefWhere[] or,
            CompiledExtractedPresentationRefWhere[] and,
            CompiledExtractedPresentationRefWhere not)
        {
            _fullName = fullName;
            _openPresentationId = openPresentationId;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compiles each string condition only when it is set, then compiles the combinators by
        /// recursion; a null filter yields null.
        /// </summary>
        public static CompiledExtractedPresentationRefWhere From(ExtractedPresentationRefWhere where)
        {
            if (where == null) return null;
            return new CompiledExtractedPresentationRefWhere(where.FullName != null ? new Querying.Predicates.CompiledStringPredicate(where.FullName) : null, where.OpenPresentationId != null ? new Querying.Predicates.CompiledStringPredicate(where.OpenPresentationId) : null, where.Or != null ? Array.ConvertAll(where.Or, (ExtractedPresentationRefWhere w) =>
            {
                return From(w);
            }) : null, where.And != null ? Array.ConvertAll(where.And, (ExtractedPresentationRefWhere w) =>
            {
                return From(w);
            }) : null, From(where.Not));
        }

        /// <summary>
        /// Like the other MatchesIndex methods, consults only $or and $and, so leaf-only nodes are
        /// true for every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledExtractedPresentationRefWhere item in _or)
                {
                    if (item != null && item.MatchesIndex(index))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledExtractedPresentationRefWhere item2 in _and)
                {
                    if (item2 != null && !item2.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// FullName is checked before OpenPresentationId, and either one failing ends the test.
        /// Example: with FullName set, OpenPresentationId null and no combinators, a reference
        /// whose full name matches gives true.
        /// </summary>
        public bool Matches(ICachedExtractedPresentationRef cache)
        {
            if (_fullName != null && !_fullName.Matches(cache.FullName)) return false;
            if (_openPresentationId != null && !_openPresentationId.Matches(cache.OpenPresentationId)) return false;
            if (_or != null)
            {
                bool matchedOr = false;
                foreach (CompiledExtractedPresentationRefWhere item in _or)
                {
                    if (item != null && item.Matches(cache))
                    {
                        matchedOr = true;
                        break;
                    }
                }
                // An empty $or array fails here because matchedOr is never set.
                if (!matchedOr) return false;
            }
            if (_and != null)
            {
                foreach (CompiledExtractedPresentationRefWhere item2 in _and)
                {
                    if (item2 != null && !item2.Matches(cache))
                    {
                        return false;
                    }
                }
            }
            if (_not != null && _not.Matches(cache)) return false;
            return true;
        }
    }

    /// <summary>
    /// Deserialized filter for a fill format. Besides its scalar leaf predicates, it nests
    /// ColorFormatWhere filters for the fore and back colors and a GradientStopWhere for the stops,
    /// so one query can constrain related objects.
    /// </summary>
    public class FillFormatWhere : Querying.IQueryNode
    {
        public Querying.Predicates.StringPredicate Type
        {
            get; set;
        }

        public Querying.Predicates.BoolPredicate Visible
        {
            get; set;
        }

        public ColorFormatWhere ForeColor
        {
            get; set;
        }

        public ColorFormatWhere BackColor
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate Transparency
        {
            get; set;
        }

        public Querying.Predicates.BoolPredicate RotateWithShape
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate Pattern
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate GradientColorType
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate GradientStyle
        {
            get; set;
        }

        public Querying.Predicates.IntPredicate GradientVariant
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate GradientAngle
        {
            get; set;
        }

        /// <summary>
        /// A single filter object rather than an array, and it appears among the children that
        /// GetChildren yields.
        /// </summary>
        public GradientStopWhere GradientStops
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate TextureName
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate TextureType
        {
            get; set;
        }

        public Querying.Predicates.StringPredicate TextureAlignment
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate TextureOffsetX
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate TextureOffsetY
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate TextureHorizontalScale
        {
            get; set;
        }

        public Querying.Predicates.FloatPredicate TextureVerticalScale
        {
            get; set;
        }

        public Querying.Predicates.BoolPredicate TextureTile
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$or")]
        public FillFormatWhere[] Or
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$and")]
        public FillFormatWhere[] And
        {
            get; set;
        }

        [Newtonsoft.Json.JsonProperty("$not")]
        public FillFormatWhere Not
        {
            get; set;
        }

        [Newtonsoft.Json.JsonExtensionData]
        public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties
        {
            get; set;
        }

        /// <summary>
        /// Nested object filters come first, labelled with the camelCase names foreColor, backColor
        /// and gradientStops, followed by the combinators as in the other filters. Scalar
        /// predicates such as Transparency are not yielded. Example: with ForeColor and Or = [a, b]
        /// set, the sequence is foreColor, $or[0], $or[1].
        /// </summary>
        System.Collections.Generic.IEnumerable<System.ValueTuple<string, Querying.IQueryNode>> Querying.IQueryNode.GetChildren()
        {
            if (ForeColor != null) yield return ("foreColor", ForeColor);
            if (BackColor != null) yield return ("backColor", BackColor);
            if (GradientStops != null) yield return ("gradientStops", GradientStops);
            if (Or != null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null) yield return ("$or[" + i + "]", Or[i]);
                }
            }
            if (And != null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null) yield return ("$and[" + i + "]", And[i]);
                }
            }
            if (Not != null) yield return ("$not", Not);
        }
    }
}

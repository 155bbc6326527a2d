/*
 * Holds the JSON form of a text-effect filter as read with Newtonsoft.Json: one optional predicate
 * per format property plus $or, $and and $not subfilters. Any unrecognised JSON keys are collected
 * into UnknownProperties. CompiledTextEffectFormatWhere.From turns it into a matcher, and
 * GetChildren exposes the subfilters to code that walks IQueryNode trees.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;

public class TextEffectFormatWhere : IQueryNode {
    public BoolPredicate FontBold { get; set; }
    public BoolPredicate FontItalic { get; set; }
    public FloatPredicate Tracking { get; set; }
    public BoolPredicate RotatedChars { get; set; }
    public BoolPredicate NormalizedHeight { get; set; }
    public BoolPredicate KernedPairs { get; set; }
    public FloatPredicate FontSize { get; set; }
    public StringPredicate FontName { get; set; }

    [JsonProperty("$or")]
    public TextEffectFormatWhere[] Or { get; set; }

    [JsonProperty("$and")]
    public TextEffectFormatWhere[] And { get; set; }

    [JsonProperty("$not")]
    public TextEffectFormatWhere Not { get; set; }

    [JsonExtensionData]
    public Dictionary<string, JToken> UnknownProperties { get; set; }

    /// <summary>
    /// Yields each non-null subfilter with a path label: $or entries first, then $and entries, then
    /// $not. Index 2 of $and is reported as "$and[2]".
    /// </summary>
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren() {
        if (this.Or is not null) {
            for (var i = 0; i < this.Or.Length; i++) {
                if (this.Or[i] is not null) yield return ("$or[" + i.ToString() + "]", this.Or[i]);
            }
        }
        if (this.And is not null) {
            for (var i = 0; i < this.And.Length; i++) {
                if (this.And[i] is not null) yield return ("$and[" + i.ToString() + "]", this.And[i]);
            }
        }
        if (this.Not is not null) yield return ("$not", this.Not);
    }
}

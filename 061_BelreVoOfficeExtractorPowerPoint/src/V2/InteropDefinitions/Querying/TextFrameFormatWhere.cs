/*
 * Describes a text-frame filter as deserialized from JSON with Newtonsoft.Json. It holds optional
 * string, float and bool predicates for auto-size, margins, orientation, anchor, word wrap and
 * bounds, combined through $or, $and and $not subfilters. Keys that match no property land in
 * UnknownProperties rather than being dropped. CompiledTextFrameFormatWhere.From compiles it, and
 * GetChildren lets IQueryNode walkers visit the subfilters.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;

public class TextFrameFormatWhere : IQueryNode {
    public StringPredicate AutoSize { get; set; }
    public FloatPredicate MarginBottom { get; set; }
    public FloatPredicate MarginLeft { get; set; }
    public FloatPredicate MarginRight { get; set; }
    public FloatPredicate MarginTop { get; set; }
    public StringPredicate Orientation { get; set; }
    public StringPredicate VerticalAnchor { get; set; }
    public BoolPredicate WordWrap { get; set; }
    public FloatPredicate BoundLeft { get; set; }
    public FloatPredicate BoundTop { get; set; }
    public FloatPredicate BoundHeight { get; set; }
    public FloatPredicate BoundWidth { get; set; }

    [JsonProperty("$or")]
    public TextFrameFormatWhere[] Or { get; set; }

    [JsonProperty("$and")]
    public TextFrameFormatWhere[] And { get; set; }

    [JsonProperty("$not")]
    public TextFrameFormatWhere Not { get; set; }

    [JsonExtensionData]
    public Dictionary<string, JToken> UnknownProperties { get; set; }

    /// <summary>
    /// Null entries are skipped but keep their index in the label, so with $or [null, X] the only
    /// $or child is labelled "$or[1]".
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

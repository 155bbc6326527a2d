/*
 * Holds a paragraph query as deserialized from JSON by Newtonsoft.Json, with property conditions
 * and the $or, $and and $not logical operators. CompiledParagraphWhere.From turns it into a
 * matcher, and GetChildren exposes the nested query nodes to IQueryNode consumers.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Where condition for paragraph queries.
    /// </summary>
    public class ParagraphWhere : IQueryNode
    {
        public TextFrameWhere? ParentTextFrame { get; set; }
        public IntPredicate? Index { get; set; }
        public StringPredicate? Text { get; set; }
        public IntPredicate? Start { get; set; }
        public IntPredicate? Length { get; set; }
        public FloatPredicate? BoundLeft { get; set; }
        public FloatPredicate? BoundTop { get; set; }
        public FloatPredicate? BoundHeight { get; set; }
        public FloatPredicate? BoundWidth { get; set; }
        public ParagraphFormatWhere? ParagraphFormat { get; set; }
        public RunFormatWhere? DefaultRunFormat { get; set; }
        public RunWhere? Runs { get; set; }

        [JsonProperty("$or")]
        public ParagraphWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public ParagraphWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public ParagraphWhere? Not { get; set; }

        /// <summary>
        /// JSON properties that match no member are collected here instead of being dropped.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields only nested query nodes, not scalar predicates, each labelled with a path
        /// segment. Null members are skipped.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ParentTextFrame != null) yield return ("parentTextFrame", ParentTextFrame);
            if (ParagraphFormat != null) yield return ("paragraphFormat", ParagraphFormat);
            if (DefaultRunFormat != null) yield return ("defaultRunFormat", DefaultRunFormat);
            if (Runs != null) yield return ("runs", Runs);
            // Array labels keep the original position, so a null entry at 0 makes the first
            // yielded label $or[1].
            if (Or != null) for (int i = 0; i < Or.Length; i++) if (Or[i] != null) yield return ($"$or[{i}]", Or[i]);
            if (And != null) for (int i = 0; i < And.Length; i++) if (And[i] != null) yield return ($"$and[{i}]", And[i]);
            if (Not != null) yield return ("$not", Not);
        }
    }
}

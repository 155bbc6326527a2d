/*
 * Defines the deserialized shape of a shadow-format filter. It has optional predicates on
 * visibility, style, type, transparency, size, blur, offsets, rotation and obscuring, a nested
 * fore-colour filter, and $or, $and and $not sub-filters under those JSON keys. Unrecognised JSON
 * keys are collected in UnknownProperties through Newtonsoft's extension-data attribute.
 */
using System.Collections.Generic;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ShadowFormatWhere : IQueryNode
    {
        public BoolPredicate? Visible { get; set; }
        public StringPredicate? Style { get; set; }
        public StringPredicate? Type { get; set; }
        public FloatPredicate? Transparency { get; set; }
        public FloatPredicate? Size { get; set; }
        public FloatPredicate? Blur { get; set; }
        public FloatPredicate? OffsetX { get; set; }
        public FloatPredicate? OffsetY { get; set; }
        public BoolPredicate? RotateWithShape { get; set; }
        public BoolPredicate? Obscured { get; set; }

        public ColorFormatWhere? ForeColor { get; set; }

        [JsonProperty("$or")]
        public ShadowFormatWhere[]? Or { get; set; }
        [JsonProperty("$and")]
        public ShadowFormatWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public ShadowFormatWhere? Not { get; set; }

        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Lists the nested filter nodes in a fixed order: foreColor first, then the $or and $and
        /// elements, then $not. Null elements are skipped, but later elements keep their original
        /// index in the label; for example, $and[1] is still labelled $and[1] when $and[0] is null.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ForeColor is not null)
                yield return ("foreColor", ForeColor);

            if (Or is not null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] is not null)
                        yield return ($"$or[{i}]", Or[i]);
                }
            }
            
            if (And is not null)
            {
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] is not null)
                        yield return ($"$and[{i}]", And[i]);
                }
            }
            
            if (Not is not null)
                yield return ($"$not", Not);
        }
    }
}

/*
 * Defines the JSON shape of a picture-crop filter. It holds optional float predicates on the
 * picture offset and size and on the shape position and size, combined with $or, $and and $not
 * branches. Unrecognized JSON keys are kept in UnknownProperties, and GetChildren reports only the
 * logical branches, since the float predicates are not query nodes.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
public class CropWhere : IQueryNode
    {
        public FloatPredicate? PictureOffsetX { get; set; }

        public FloatPredicate? PictureOffsetY { get; set; }

        public FloatPredicate? PictureWidth { get; set; }

        public FloatPredicate? PictureHeight { get; set; }

        public FloatPredicate? ShapeLeft { get; set; }

        public FloatPredicate? ShapeTop { get; set; }

        public FloatPredicate? ShapeWidth { get; set; }

        public FloatPredicate? ShapeHeight { get; set; }

        [JsonProperty("$or")]
        public CropWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public CropWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public CropWhere? Not { get; set; }

        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Entries come out in the order $or, $and, $not. Null array elements are skipped while
        /// their indexes still appear in the labels, so [a, null, b] under $or yields "$or[0]" and
        /// "$or[2]".
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Or is not null)
            {
                for (int i = 0; i < Or.Length; i++)
                {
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
}

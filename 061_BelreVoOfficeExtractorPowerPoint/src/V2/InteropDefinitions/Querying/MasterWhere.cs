/*
 * Holds the deserialized JSON form of a slide master query, with one optional filter per master
 * property and the $or, $and and $not combinators mapped by explicit JSON names. Keys that match
 * no property are collected rather than dropped. Through IQueryNode it lists its nested query
 * nodes under path-like labels so they can be traversed. CompiledMasterWhere.From converts it into
 * the evaluable form.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class MasterWhere : IQueryNode
    {
        public StringPredicate Name { get; set; }
        public TextStylesWhere TextStyles { get; set; }
        public FontSchemeWhere FontScheme { get; set; }
        public ColorSchemeWhere ColorScheme { get; set; }
        public ShapeWhere Shapes { get; set; }
        public CustomLayoutWhere CustomLayouts { get; set; }
        [JsonProperty("$or")]
        public MasterWhere[] Or { get; set; }
        [JsonProperty("$and")]
        public MasterWhere[] And { get; set; }
        [JsonProperty("$not")]
        public MasterWhere Not { get; set; }
        /// <summary>
        /// Newtonsoft.Json places any JSON key not bound to a property here, so unrecognised keys
        /// remain available instead of being silently lost.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// Yields nested query nodes in a fixed order: textStyles, fontScheme, colorScheme, shapes,
        /// customLayouts, then $or, $and and $not. Unset children are skipped. Name is a
        /// StringPredicate rather than a child node, so it is never yielded.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (TextStyles != null)
            {
                yield return ("textStyles", TextStyles);
            }

            if (FontScheme != null)
            {
                yield return ("fontScheme", FontScheme);
            }

            if (ColorScheme != null)
            {
                yield return ("colorScheme", ColorScheme);
            }

            if (Shapes != null)
            {
                yield return ("shapes", Shapes);
            }

            if (CustomLayouts != null)
            {
                yield return ("customLayouts", CustomLayouts);
            }

            if (Or != null)
            {
                // Null entries are skipped, but each label keeps the entry's position in the
                // array, so Or = [null, x] yields only "$or[1]".
                for (int __i = 0; __i < Or.Length; __i++)
                {
                    if (Or[__i] != null)
                    {
                        yield return ($"$or[{__i}]", Or[__i]);
                    }
                }
            }

            if (And != null)
            {
                for (int __i = 0; __i < And.Length; __i++)
                {
                    if (And[__i] != null)
                    {
                        yield return ($"$and[{__i}]", And[__i]);
                    }
                }
            }

            if (Not != null)
            {
                yield return ("$not", Not);
            }
        }
    }
}

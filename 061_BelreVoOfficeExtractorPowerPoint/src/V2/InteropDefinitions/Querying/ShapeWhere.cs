/*
 * Represents a shape filter read from JSON. Scalar shape attributes are tested by predicate
 * properties, related objects and sub-formats get their own nested filter nodes, and the $or, $and
 * and $not keys combine ShapeWhere filters. GetChildren yields only the nested nodes, each paired
 * with a path segment name, so code walking the query tree can visit them in a fixed order.
 * Newtonsoft collects any JSON key that matches no property into UnknownProperties.
 */
using System;
using System.Collections.Generic;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class ShapeWhere : IQueryNode
    {
        /// <summary>
        /// Each Parent filter is a separate child node that GetChildren reports under a camelCase
        /// name. ParentShape is itself a ShapeWhere, so parent chains can nest to any depth.
        /// </summary>
        public SlideWhere ParentSlide { get; set; }
        public MasterWhere ParentMaster { get; set; }
        public CustomLayoutWhere ParentCustomLayout { get; set; }
        public ShapeWhere ParentShape { get; set; }
        /// <summary>
        /// These predicate properties, from Id down to AutoShapeType, are never yielded by
        /// GetChildren. Code that only walks children will not visit them, so it must read them
        /// directly.
        /// </summary>
        public IntPredicate Id { get; set; }
        public StringPredicate Name { get; set; }
        public FloatPredicate Height { get; set; }
        public FloatPredicate Width { get; set; }
        public FloatPredicate Top { get; set; }
        public FloatPredicate Left { get; set; }
        public FloatPredicate Rotation { get; set; }
        public IntPredicate ZOrderPosition { get; set; }
        public StringPredicate AlternativeText { get; set; }
        public BoolPredicate Visible { get; set; }
        public BoolPredicate HasTextFrame { get; set; }
        public BoolPredicate HasTable { get; set; }
        public BoolPredicate HasChart { get; set; }
        public BoolPredicate HorizontalFlip { get; set; }
        public BoolPredicate VerticalFlip { get; set; }
        public BoolPredicate LockAspectRatio { get; set; }
        public BoolPredicate Locked { get; set; }
        public StringPredicate Type { get; set; }
        public StringPredicate AutoShapeType { get; set; }
        /// <summary>
        /// From Table onward, each non-null filter is yielded as a child, in the same order as the
        /// checks in GetChildren.
        /// </summary>
        public TableWhere Table { get; set; }
        public TextFrameWhere TextFrame { get; set; }
        public FillFormatWhere Fill { get; set; }
        public LineFormatWhere Border { get; set; }
        public ShadowFormatWhere Shadow { get; set; }
        public GlowFormatWhere Glow { get; set; }
        public ReflectionFormatWhere Reflection { get; set; }
        public SoftEdgeFormatWhere SoftEdge { get; set; }
        public PlaceholderFormatWhere PlaceholderFormat { get; set; }
        public ConnectorFormatWhere ConnectorFormat { get; set; }
        public ChartWhere Chart { get; set; }
        public CalloutWhere Callout { get; set; }
        public TextEffectFormatWhere TextEffect { get; set; }
        public PictureFormatWhere PictureFormat { get; set; }
        public TagWhere Tags { get; set; }
        /// <summary>
        /// This is the same type as its owner, so a query can recurse through nested shapes.
        /// Together with ParentShape, a query tree can grow to any depth.
        /// </summary>
        public ShapeWhere Shapes { get; set; }

        /// <summary>
        /// This is read from the "$or" key rather than "Or". Null elements are kept in the array
        /// but skipped when children are listed.
        /// </summary>
        [JsonProperty(PropertyName = "$or")]
        public ShapeWhere[] Or { get; set; }

        [JsonProperty(PropertyName = "$and")]
        public ShapeWhere[] And { get; set; }

        [JsonProperty(PropertyName = "$not")]
        public ShapeWhere Not { get; set; }

        /// <summary>
        /// Newtonsoft fills this with every JSON key that matches no declared property, such as a
        /// misspelled field, instead of dropping it.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken> UnknownProperties { get; set; }

        /// <summary>
        /// This is an explicit interface implementation, so it can only be called through
        /// IQueryNode. It is a lazy iterator that yields parents first, then sub-formats, tags and
        /// shapes, and last the combinators. Null members are left out.
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (ParentSlide != null)
            {
                yield return ("parentSlide", ParentSlide);
            }
            if (ParentMaster != null)
            {
                yield return ("parentMaster", ParentMaster);
            }
            if (ParentCustomLayout != null)
            {
                yield return ("parentCustomLayout", ParentCustomLayout);
            }
            if (ParentShape != null)
            {
                yield return ("parentShape", ParentShape);
            }
            if (Table != null)
            {
                yield return ("table", Table);
            }
            if (TextFrame != null)
            {
                yield return ("textFrame", TextFrame);
            }
            if (Fill != null)
            {
                yield return ("fill", Fill);
            }
            if (Border != null)
            {
                yield return ("border", Border);
            }
            if (Shadow != null)
            {
                yield return ("shadow", Shadow);
            }
            if (Glow != null)
            {
                yield return ("glow", Glow);
            }
            if (Reflection != null)
            {
                yield return ("reflection", Reflection);
            }
            if (SoftEdge != null)
            {
                yield return ("softEdge", SoftEdge);
            }
            if (PlaceholderFormat != null)
            {
                yield return ("placeholderFormat", PlaceholderFormat);
            }
            if (ConnectorFormat != null)
            {
                yield return ("connectorFormat", ConnectorFormat);
            }
            if (Chart != null)
            {
                yield return ("chart", Chart);
            }
            if (Callout != null)
            {
                yield return ("callout", Callout);
            }
            if (TextEffect != null)
            {
                yield return ("textEffect", TextEffect);
            }
            if (PictureFormat != null)
            {
                yield return ("pictureFormat", PictureFormat);
            }
            if (Tags != null)
            {
                yield return ("tags", Tags);
            }
            if (Shapes != null)
            {
                yield return ("shapes", Shapes);
            }
            if (Or != null)
            {
                // Names keep the original array index even when entries are skipped. For example,
                // Or = [a, null, b] yields "$or[0]" for a and "$or[2]" for b, with no "$or[1]".
                for (int i = 0; i < Or.Length; i++)
                {
                    if (Or[i] != null)
                    {
                        yield return ($"$or[{i}]", Or[i]);
                    }
                }
            }
            if (And != null)
            {
                // This uses the same indexing rule as $or. A null or empty array yields nothing.
                for (int i = 0; i < And.Length; i++)
                {
                    if (And[i] != null)
                    {
                        yield return ($"$and[{i}]", And[i]);
                    }
                }
            }
            // $not holds a single filter rather than an array, so its name carries no index.
            if (Not != null)
            {
                yield return ("$not", Not);
            }
        }
    }
}

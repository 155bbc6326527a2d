/*
 * Query node for a shape, the widest in this set. Nullable flags cover scalar values, while typed
 * members nest further queries for formatting, content, tags, child shapes and parents. Shapes and
 * ParentShape are themselves ShapesQuery, and Table, TextFrame and the parent queries can lead
 * back to shapes, so the tree can nest as deep as the JSON does. GetChildren reports each nested
 * node that is set under its camelCase key.
 */
using System.Collections;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class ShapesQuery : IQueryNode
	{
		
		/// <summary>
		/// All bool? members here are flags. Null means the key was absent, and GetChildren never
		/// visits them because they are not nodes.
		/// </summary>
		public bool? Id { get; set; }

		
		public bool? Name { get; set; }

		
		public bool? Height { get; set; }

		
		public bool? Width { get; set; }

		
		public bool? Top { get; set; }

		
		public bool? Left { get; set; }

		
		public bool? Rotation { get; set; }

		
		public bool? ZOrderPosition { get; set; }

		
		public bool? AlternativeText { get; set; }

		
		public bool? Visible { get; set; }

		
		public bool? HasTextFrame { get; set; }

		
		public bool? HasTable { get; set; }

		
		public bool? HasChart { get; set; }

		
		public bool? HorizontalFlip { get; set; }

		
		public bool? VerticalFlip { get; set; }

		
		public bool? LockAspectRatio { get; set; }

		
		public bool? Locked { get; set; }

		
		public bool? Type { get; set; }

		
		public bool? AutoShapeType { get; set; }

		
		/// <summary>
		/// From here down, each non-null member is a nested query node that GetChildren yields.
		/// </summary>
		public TableQuery Table { get; set; }

		
		public TextFrameQuery TextFrame { get; set; }

		
		public FillFormatQuery Fill { get; set; }

		
		public LineFormatQuery Border { get; set; }

		
		public ShadowFormatQuery Shadow { get; set; }

		
		public GlowFormatQuery Glow { get; set; }

		
		public ReflectionFormatQuery Reflection { get; set; }

		
		public SoftEdgeFormatQuery SoftEdge { get; set; }

		
		public PlaceholderFormatQuery PlaceholderFormat { get; set; }

		
		public ConnectorFormatQuery ConnectorFormat { get; set; }

		
		public ChartQuery Chart { get; set; }

		
		public CalloutQuery Callout { get; set; }

		
		public TextEffectFormatQuery TextEffect { get; set; }

		
		public PictureFormatQuery PictureFormat { get; set; }

		
		public TagsQuery Tags { get; set; }

		
		/// <summary>
		/// Same type as this class, so a child-shape query repeats the full shape query shape.
		/// </summary>
		public ShapesQuery Shapes { get; set; }

		
		/// <summary>
		/// Three parent queries of different node types. Any combination may be set, and each one
		/// that is set is yielded separately.
		/// </summary>
		public SlidesQuery ParentSlide { get; set; }

		
		public MasterQuery ParentMaster { get; set; }

		
		public CustomLayoutsQuery ParentCustomLayout { get; set; }

		
		/// <summary>
		/// Also a ShapesQuery, which allows nesting upward as well as downward.
		/// </summary>
		public ShapesQuery ParentShape { get; set; }

		[JsonProperty("$where")]
		public ShapeWhere Where { get; set; }

		/// <summary>
		/// Holds JSON keys that bind to no property. These keys are not walked as children.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// The order matches the property declarations, with "$where" yielded last. For example, a
		/// query with only Fill and Where set yields ("fill", …) then ("$where", …).
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Table != null) yield return ("table", Table);
			if (TextFrame != null) yield return ("textFrame", TextFrame);
			if (Fill != null) yield return ("fill", Fill);
			if (Border != null) yield return ("border", Border);
			if (Shadow != null) yield return ("shadow", Shadow);
			if (Glow != null) yield return ("glow", Glow);
			if (Reflection != null) yield return ("reflection", Reflection);
			if (SoftEdge != null) yield return ("softEdge", SoftEdge);
			if (PlaceholderFormat != null) yield return ("placeholderFormat", PlaceholderFormat);
			if (ConnectorFormat != null) yield return ("connectorFormat", ConnectorFormat);
			if (Chart != null) yield return ("chart", Chart);
			if (Callout != null) yield return ("callout", Callout);
			if (TextEffect != null) yield return ("textEffect", TextEffect);
			if (PictureFormat != null) yield return ("pictureFormat", PictureFormat);
			if (Tags != null) yield return ("tags", Tags);
			if (Shapes != null) yield return ("shapes", Shapes);
			if (ParentSlide != null) yield return ("parentSlide", ParentSlide);
			if (ParentMaster != null) yield return ("parentMaster", ParentMaster);
			if (ParentCustomLayout != null) yield return ("parentCustomLayout", ParentCustomLayout);
			if (ParentShape != null) yield return ("parentShape", ParentShape);
			if (Where != null) yield return ("$where", Where);
		}
	}
}

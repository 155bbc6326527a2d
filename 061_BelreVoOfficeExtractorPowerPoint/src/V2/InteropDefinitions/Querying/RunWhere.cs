/*
 * Defines the JSON query shape for filtering text runs. A run can be filtered by parent paragraph
 * and text frame, index and text, start and length, bounding box and run format, with $or, $and
 * and $not combinators mapped from JSON keys. Unrecognized keys are kept in UnknownProperties.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.Containers;
using BelreVo.OfficeExtractor.PowerPoint.Core.Data;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Caching;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class RunWhere : IQueryNode
	{
		// Public properties
		public ParagraphWhere ParentParagraph { get; set; }
		public TextFrameWhere ParentTextFrame { get; set; }
		public IntPredicate Index { get; set; }
		public StringPredicate Text { get; set; }
		public IntPredicate Start { get; set; }
		public IntPredicate Length { get; set; }
		public FloatPredicate BoundLeft { get; set; }
		public FloatPredicate BoundTop { get; set; }
		public FloatPredicate BoundHeight { get; set; }
		public FloatPredicate BoundWidth { get; set; }
		public RunFormatWhere RunFormat { get; set; }
		[JsonProperty("$or")]
		public RunWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public RunWhere[] And { get; set; }
		[JsonProperty("$not")]
		public RunWhere Not { get; set; }
		[JsonExtensionData]
		public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

		// Interface methods
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// Only the nested filter nodes are yielded, in the order parent paragraph, parent text
			// frame, run format, then the logical children; the Index, Text, Start, Length and
			// bound predicates are not yielded.
			if (ParentParagraph != null) { yield return ("parentParagraph", ParentParagraph); }
			if (ParentTextFrame != null) { yield return ("parentTextFrame", ParentTextFrame); }
			if (RunFormat != null) { yield return ("runFormat", RunFormat); }
			if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
			if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
			if (Not != null) { yield return ("$not", Not); }
		}
	}
}

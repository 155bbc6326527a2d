/*
 * Describes, as data bound from JSON, the conditions a query can place on a presentation's runtime
 * state. It holds predicates on the open id, name, saved flag and read-only flag, nested nodes for
 * the application, slide-show window and windows, and $or, $and and $not combinators.
 * CompiledPresentationRuntimeWhere.From turns it into a form that can be evaluated.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class PresentationRuntimeWhere : IQueryNode
	{
		public StringPredicate OpenPresentationId { get; set; }
		public StringPredicate Name { get; set; }
		public BoolPredicate Saved { get; set; }
		public BoolPredicate ReadOnly { get; set; }
		public ApplicationWhere Application { get; set; }
		public SlideShowWindowWhere SlideShowWindow { get; set; }
		public WindowWhere Windows { get; set; }
		[JsonProperty("$or")]
		public PresentationRuntimeWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public PresentationRuntimeWhere[] And { get; set; }
		[JsonProperty("$not")]
		public PresentationRuntimeWhere Not { get; set; }
		/// <summary>
		/// JSON keys that match no property are collected here instead of being dropped.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }
		/// <summary>
		/// Yields each non-null nested query node under a camelCase label. Array entries keep their
		/// original index, so a null at $or[0] makes the first $or label $or[1]. The string and
		/// bool predicates are not yielded.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Application != null) yield return ("application", Application);
			if (SlideShowWindow != null) yield return ("slideShowWindow", SlideShowWindow);
			if (Windows != null) yield return ("windows", Windows);
			if (Or != null) for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) yield return ($"$or[{i}]", Or[i]); }
			if (And != null) for (var i = 0; i < And.Length; i++) { if (And[i] != null) yield return ($"$and[{i}]", And[i]); }
			if (Not != null) yield return ("$not", Not);
		}
	}
}

/*
 * Holds the JSON form of a query on where a presentation came from: string predicates on its full
 * name and path, plus $or, $and and $not combinators, compiled by
 * CompiledPresentationSourceWhere.From.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class PresentationSourceWhere : IQueryNode
	{
		public StringPredicate FullName { get; set; }
		public StringPredicate Path { get; set; }
		[JsonProperty("$or")]
		public PresentationSourceWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public PresentationSourceWhere[] And { get; set; }
		[JsonProperty("$not")]
		public PresentationSourceWhere Not { get; set; }
		/// <summary>
		/// Any JSON key that is not mapped to a property lands in this dictionary.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }
		/// <summary>
		/// Yields only the combinator children, each labelled with its array position, and skips
		/// null entries without renumbering the rest.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Or != null) for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) yield return ($"$or[{i}]", Or[i]); }
			if (And != null) for (var i = 0; i < And.Length; i++) { if (And[i] != null) yield return ($"$and[{i}]", And[i]); }
			if (Not != null) yield return ("$not", Not);
		}
	}
}

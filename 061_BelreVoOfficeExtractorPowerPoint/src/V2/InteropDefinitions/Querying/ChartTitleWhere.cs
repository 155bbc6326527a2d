/*
 * Defines a JSON-bound filter on a chart title's text that can be nested through $or, $and and
 * $not, with unmapped JSON keys gathered into UnknownProperties. GetChildren exposes only the
 * nested logical clauses, labelled by operator and array index, so Text is never yielded as a
 * child.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class ChartTitleWhere : IQueryNode
	{
		// Content predicates
		public StringPredicate? Text { get; set; }
		
		// Logical operators
		[JsonProperty("$or")]
		public ChartTitleWhere[]? Or { get; set; }
		
		[JsonProperty("$and")]
		public ChartTitleWhere[]? And { get; set; }
		
		[JsonProperty("$not")]
		public ChartTitleWhere? Not { get; set; }
		
		[JsonExtensionData]
		public Dictionary<string, JToken>? UnknownProperties { get; set; }
		
		// IQueryNode implementation
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// Null entries in $or or $and are skipped without renumbering the labels of the
			// remaining entries.
			if (Or != null)
			{
				for (int i = 0; i < Or.Length; i++)
				{
					if (Or[i] != null)
						yield return ($"$or[{i}]", Or[i]);
				}
			}
			if (And != null)
			{
				for (int i = 0; i < And.Length; i++)
				{
					if (And[i] != null)
						yield return ($"$and[{i}]", And[i]);
				}
			}
			if (Not != null)
				yield return ("$not", Not);
		}
	}
}

/*
 * Defines a JSON-bound filter on a chart plot area's position, size and inner-area measurements
 * that can be nested through $or, $and and $not. Newtonsoft.Json fills the properties. GetChildren
 * yields only the nested logical clauses and never the numeric predicates.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class ChartPlotAreaWhere : IQueryNode
	{
		// Position predicates
		public DoublePredicate? Top { get; set; }
		
		public DoublePredicate? Left { get; set; }
		
		// Size predicates
		public DoublePredicate? Width { get; set; }
		
		public DoublePredicate? Height { get; set; }
		
		// Inside predicates
		public DoublePredicate? InsideTop { get; set; }
		
		public DoublePredicate? InsideLeft { get; set; }
		
		public DoublePredicate? InsideWidth { get; set; }
		
		public DoublePredicate? InsideHeight { get; set; }
		
		// Logical operators
		[JsonProperty("$or")]
		public ChartPlotAreaWhere[]? Or { get; set; }
		
		[JsonProperty("$and")]
		public ChartPlotAreaWhere[]? And { get; set; }
		
		[JsonProperty("$not")]
		public ChartPlotAreaWhere? Not { get; set; }
		
		/// <summary>
		/// Any JSON key that does not bind to a property is kept here instead of being dropped, so
		/// unrecognised keys are still available after deserialization.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken>? UnknownProperties { get; set; }
		
		// IQueryNode implementation
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// Children come in the order $or entries, $and entries, then $not. Null slots are
			// skipped but keep their index, so with [a, null, c] the labels are $or[0] and $or[2].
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

/*
 * Defines the JSON-bound filter for a chart: scalar predicates on chart type, style, title, legend
 * and data-table flags and 3D settings, plus sub-filters for the owning shape, title, legend, plot
 * area, chart area and axes, all combinable with $or, $and and $not. JSON keys that map to no
 * property collect in UnknownProperties. GetChildren yields each non-null sub-filter under a
 * camelCase label and then the logical clauses. This lets the tree of nested IQueryNode objects be
 * walked while the scalar predicates stay on this node.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class ChartWhere : IQueryNode
	{
		/// <summary>
		/// Sub-filter on the shape that holds the chart; when set, it is yielded first, labelled
		/// parentShape.
		/// </summary>
		public ShapeWhere? ParentShape { get; set; }
		
		// Terminal predicates
		public StringPredicate? ChartType { get; set; }
		
		public IntPredicate? ChartStyle { get; set; }
		
		public BoolPredicate? HasTitle { get; set; }
		
		public BoolPredicate? HasLegend { get; set; }
		
		public BoolPredicate? HasDataTable { get; set; }
		
		// 3D chart properties
		public IntPredicate? Elevation { get; set; }
		
		public IntPredicate? Rotation { get; set; }
		
		public IntPredicate? Perspective { get; set; }

		public StringPredicate? BarShape { get; set; }

		public StringPredicate? PlotBy { get; set; }

        public StringPredicate? DisplayBlanksAs { get; set; }

		public BoolPredicate? ShowDataLabelsOverMaximum { get; set; }

		public IntPredicate? ChartGroupCount { get; set; }

		

		public ChartTitleWhere? Title { get; set; }
		
		public ChartLegendWhere? Legend { get; set; }
		
		public ChartPlotAreaWhere? PlotArea { get; set; }
		
		public ChartAreaWhere? ChartArea { get; set; }
		
		
		// Nested collection/structure predicates
		public ChartAxisWhere? Axes { get; set; }
		
		
		// Logical operators
		[JsonProperty("$or")]
		public ChartWhere[]? Or { get; set; }
		
		[JsonProperty("$and")]
		public ChartWhere[]? And { get; set; }
		
		[JsonProperty("$not")]
		public ChartWhere? Not { get; set; }
		
		[JsonExtensionData]
		public Dictionary<string, JToken>? UnknownProperties { get; set; }
		
		// IQueryNode implementation
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// Labels are literal strings, so a consumer sees parentShape, title, legend, plotArea,
			// chartArea and axes in that order before any $or, $and or $not child. Unset
			// sub-filters are simply omitted.
			if (ParentShape != null)
				yield return ("parentShape", ParentShape);
			
			if (Title != null)
				yield return ("title", Title);
			if (Legend != null)
				yield return ("legend", Legend);
			if (PlotArea != null)
				yield return ("plotArea", PlotArea);
			if (ChartArea != null)
				yield return ("chartArea", ChartArea);
			
			if (Axes != null)
				yield return ("axes", Axes);
			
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

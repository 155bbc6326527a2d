/*
 * Deserialized query node for line formatting: thirteen nullable flags, two nested
 * ColorFormatQuery nodes for fore and back color, and an optional "$where" node. Only the nested
 * nodes take part in GetChildren.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class LineFormatQuery : IQueryNode
	{
		public bool? Visible { get; set; }
		public bool? Weight { get; set; }
		public bool? Transparency { get; set; }
		public bool? DashStyle { get; set; }
		public bool? Style { get; set; }
		public bool? Pattern { get; set; }
		public bool? InsetPen { get; set; }
		/// <summary>
		/// Arrowhead flags come in begin and end pairs for style, length and width, each settable
		/// on its own.
		/// </summary>
		public bool? BeginArrowheadStyle { get; set; }
		public bool? EndArrowheadStyle { get; set; }
		public bool? BeginArrowheadLength { get; set; }
		public bool? EndArrowheadLength { get; set; }
		public bool? BeginArrowheadWidth { get; set; }
		public bool? EndArrowheadWidth { get; set; }
		public ColorFormatQuery ForeColor { get; set; }
		public ColorFormatQuery BackColor { get; set; }
		[JsonProperty("$where")]
		public LineFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields foreColor, backColor, then "$where"; null members are skipped, and the name
		/// strings are written by hand.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ForeColor != null)
			{
				yield return ("foreColor", ForeColor);
			}
			if (BackColor != null)
			{
				yield return ("backColor", BackColor);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

/*
 * Deserialized query node for text frame formatting: twelve nullable flags covering auto size,
 * margins, orientation, anchoring, wrapping and bounds, plus an optional "$where" node. With no
 * nested query types, GetChildren yields at most one child.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class TextFrameFormatQuery : IQueryNode
	{
		public bool? AutoSize { get; set; }
		public bool? MarginBottom { get; set; }
		public bool? MarginLeft { get; set; }
		public bool? MarginRight { get; set; }
		public bool? MarginTop { get; set; }
		public bool? Orientation { get; set; }
		public bool? VerticalAnchor { get; set; }
		public bool? WordWrap { get; set; }
		/// <summary>
		/// These four bound flags carry the same names as the bound flags of RunsQuery.
		/// </summary>
		public bool? BoundLeft { get; set; }
		public bool? BoundTop { get; set; }
		public bool? BoundHeight { get; set; }
		public bool? BoundWidth { get; set; }
		[JsonProperty("$where")]
		public TextFrameFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Returns an empty sequence when Where is null.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

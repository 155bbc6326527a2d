/*
 * Deserialized query node for gradient stops, shaped like GlowFormatQuery: two flags, a nested
 * ColorFormatQuery, and an optional "$where" node of type GradientStopWhere.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class GradientStopsQuery : IQueryNode
	{
		public bool? Position { get; set; }
		public bool? Transparency { get; set; }
		public ColorFormatQuery Color { get; set; }
		[JsonProperty("$where")]
		public GradientStopWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields "color" then "$where", omitting nulls, so only the nested nodes reach a tree
		/// walker.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Color != null)
			{
				yield return ("color", Color);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

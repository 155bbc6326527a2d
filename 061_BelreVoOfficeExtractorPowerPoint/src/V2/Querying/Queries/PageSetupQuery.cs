/*
 * Deserialized query node for page setup values: six nullable flags and an optional "$where" node.
 * No nested query types exist here, so GetChildren yields at most one child.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class PageSetupQuery : IQueryNode
	{
		public bool? FirstSlideNumber { get; set; }
		public bool? SlideWidth { get; set; }
		public bool? SlideHeight { get; set; }
		public bool? SlideSize { get; set; }
		public bool? SlideOrientation { get; set; }
		public bool? NotesOrientation { get; set; }
		[JsonProperty("$where")]
		public PageSetupWhere Where { get; set; }

		/// <summary>
		/// Receives any JSON key that names no member, so unknown keys remain visible after
		/// deserialization.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

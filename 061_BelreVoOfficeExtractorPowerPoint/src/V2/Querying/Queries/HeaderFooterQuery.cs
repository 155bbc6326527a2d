/*
 * Deserialized query node for header and footer values: four nullable flags and an optional
 * "$where" node, which is the only member GetChildren can yield.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class HeaderFooterQuery : IQueryNode
	{
		public bool? Text { get; set; }
		public bool? Visible { get; set; }
		public bool? UseFormat { get; set; }
		public bool? Format { get; set; }
		[JsonProperty("$where")]
		public HeaderFooterWhere Where { get; set; }

		/// <summary>
		/// JSON keys with no matching property collect here instead of being dropped.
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

/*
 * Deserialized query node for soft edges: flags for type and radius and an optional "$where" node,
 * the only member GetChildren can yield.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class SoftEdgeFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? Radius { get; set; }
		[JsonProperty("$where")]
		public SoftEdgeFormatWhere Where { get; set; }

		/// <summary>
		/// Holds JSON keys that match neither flag nor "$where".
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

/*
 * Deserialized query node for reflection effects: five nullable flags that stay null when their
 * JSON key is absent, and an optional "$where" node.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class ReflectionFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? Transparency { get; set; }
		public bool? Size { get; set; }
		public bool? Blur { get; set; }
		public bool? Offset { get; set; }
		[JsonProperty("$where")]
		public ReflectionFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields one ("$where", Where) pair when Where is set and an empty sequence otherwise.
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

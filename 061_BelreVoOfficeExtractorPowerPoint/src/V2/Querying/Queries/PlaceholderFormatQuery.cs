/*
 * Deserialized query node for placeholder format: three nullable flags and an optional "$where"
 * node, the only possible child GetChildren yields.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class PlaceholderFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? Name { get; set; }
		public bool? ContainedType { get; set; }
		/// <summary>
		/// The "$where" key is mapped explicitly because a C# property name cannot begin with a
		/// dollar sign.
		/// </summary>
		[JsonProperty("$where")]
		public PlaceholderFormatWhere Where { get; set; }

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

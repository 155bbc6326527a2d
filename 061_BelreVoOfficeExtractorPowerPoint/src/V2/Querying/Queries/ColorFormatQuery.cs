/*
 * Deserialized query node for color values: five nullable flags that stay null when their JSON key
 * is absent, plus an optional "$where" node, the only child GetChildren can yield.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class ColorFormatQuery : IQueryNode
	{
		public bool? Rgb { get; set; }
		public bool? Type { get; set; }
		public bool? ThemeColorIndex { get; set; }
		public bool? Brightness { get; set; }
		public bool? TintAndShade { get; set; }
		[JsonProperty("$where")]
		public ColorFormatWhere Where { get; set; }

		/// <summary>
		/// Unmatched JSON keys are collected here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// The yielded name is a literal, so it has to be kept in step with the JsonProperty key by
		/// hand.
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

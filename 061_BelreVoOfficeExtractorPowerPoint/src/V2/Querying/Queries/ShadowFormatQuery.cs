/*
 * Deserialized query node for shadow formatting: ten nullable flags for plain shadow values, a
 * nested ColorFormatQuery for the shadow's fore color, and an optional "$where" node. FontQuery
 * nests this type, so a font query can carry a shadow query.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class ShadowFormatQuery : IQueryNode
	{
		public bool? Visible { get; set; }
		public bool? Style { get; set; }
		public bool? Type { get; set; }
		public bool? Transparency { get; set; }
		public bool? Size { get; set; }
		public bool? Blur { get; set; }
		public bool? OffsetX { get; set; }
		public bool? OffsetY { get; set; }
		public bool? RotateWithShape { get; set; }
		public bool? Obscured { get; set; }
		public ColorFormatQuery ForeColor { get; set; }
		[JsonProperty("$where")]
		public ShadowFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields "foreColor" then "$where", skipping nulls; a flags-only query yields an empty
		/// sequence.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ForeColor != null)
			{
				yield return ("foreColor", ForeColor);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

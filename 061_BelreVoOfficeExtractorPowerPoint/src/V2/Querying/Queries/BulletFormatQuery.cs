/*
 * Holds a JSON-deserialized query over bullet formatting: nullable flags for plain values, a
 * nested FontQuery for the bullet font, and an optional "$where" node. Tree walkers reach only the
 * object-valued members, through GetChildren, never the flags.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class BulletFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? Character { get; set; }
		public bool? CharacterString { get; set; }
		public bool? RelativeSize { get; set; }
		public bool? UseTextColor { get; set; }
		public bool? UseTextFont { get; set; }
		public bool? StartValue { get; set; }
		public bool? Number { get; set; }
		public bool? Style { get; set; }
		public bool? Visible { get; set; }
		public FontQuery Font { get; set; }
		[JsonProperty("$where")]
		public BulletFormatWhere Where { get; set; }

		/// <summary>
		/// Any JSON key that matches no member is kept here rather than dropped.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields "font" then "$where", skipping null members, so a query with neither yields an
		/// empty sequence.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Font != null)
			{
				yield return ("font", Font);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

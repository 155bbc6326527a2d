/*
 * Deserialized query node for font settings. Fourteen nullable flags cover plain font values; five
 * nested nodes reuse the fill, glow, shadow and color query types, so one font query can reach
 * into those formats, and an optional "$where" node sits alongside. FontQuery is itself nested by
 * BulletFormatQuery and RunFormatQuery.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class FontQuery : IQueryNode
	{
		public bool? Name { get; set; }
		public bool? NameFarEast { get; set; }
		public bool? NameComplexScript { get; set; }
		public bool? Size { get; set; }
		public bool? Bold { get; set; }
		public bool? Italic { get; set; }
		public bool? Underline { get; set; }
		public bool? UnderlineStyle { get; set; }
		public bool? Superscript { get; set; }
		public bool? Subscript { get; set; }
		public bool? StrikeThrough { get; set; }
		public bool? DoubleStrikeThrough { get; set; }
		public bool? SmallCaps { get; set; }
		public bool? AllCaps { get; set; }
		public FillFormatQuery Fill { get; set; }
		public GlowFormatQuery Glow { get; set; }
		public ShadowFormatQuery Shadow { get; set; }
		/// <summary>
		/// UnderlineColor and Highlight are separate ColorFormatQuery instances and are yielded
		/// under separate names.
		/// </summary>
		public ColorFormatQuery UnderlineColor { get; set; }
		public ColorFormatQuery Highlight { get; set; }
		[JsonProperty("$where")]
		public FontWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Order follows declaration: fill, glow, shadow, underlineColor, highlight, then "$where";
		/// null members are skipped.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Fill != null)
			{
				yield return ("fill", Fill);
			}
			if (Glow != null)
			{
				yield return ("glow", Glow);
			}
			if (Shadow != null)
			{
				yield return ("shadow", Shadow);
			}
			if (UnderlineColor != null)
			{
				yield return ("underlineColor", UnderlineColor);
			}
			if (Highlight != null)
			{
				yield return ("highlight", Highlight);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

/*
 * Deserialized query node for fill formatting: seventeen nullable flags for plain fill values and
 * three nested nodes, ForeColor and BackColor as ColorFormatQuery and GradientStops as
 * GradientStopsQuery, plus an optional "$where" node. GetChildren hands only the nested nodes to a
 * tree walker; the flags are not part of that sequence.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class FillFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? Visible { get; set; }
		public bool? Transparency { get; set; }
		public bool? RotateWithShape { get; set; }
		public bool? Pattern { get; set; }
		public bool? GradientColorType { get; set; }
		public bool? GradientStyle { get; set; }
		public bool? GradientVariant { get; set; }
		public bool? GradientAngle { get; set; }
		public bool? TextureName { get; set; }
		public bool? TextureType { get; set; }
		public bool? TextureAlignment { get; set; }
		public bool? TextureOffsetX { get; set; }
		public bool? TextureOffsetY { get; set; }
		public bool? TextureHorizontalScale { get; set; }
		public bool? TextureVerticalScale { get; set; }
		public bool? TextureTile { get; set; }
		/// <summary>
		/// Both colors share the ColorFormatQuery shape, so the same color flags apply to each.
		/// </summary>
		public ColorFormatQuery ForeColor { get; set; }
		public ColorFormatQuery BackColor { get; set; }
		public GradientStopsQuery GradientStops { get; set; }
		[JsonProperty("$where")]
		public FillFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields foreColor, backColor, gradientStops, then "$where", skipping nulls; the names are
		/// camelCase literals, not derived from the property names.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ForeColor != null)
			{
				yield return ("foreColor", ForeColor);
			}
			if (BackColor != null)
			{
				yield return ("backColor", BackColor);
			}
			if (GradientStops != null)
			{
				yield return ("gradientStops", GradientStops);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

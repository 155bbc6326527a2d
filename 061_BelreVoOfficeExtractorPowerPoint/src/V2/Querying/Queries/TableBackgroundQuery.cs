/*
 * Query node for a table background, with no flags of its own. It only nests fill, picture,
 * reflection and shadow queries and an optional "$where" filter. GetChildren yields whichever of
 * these are set, in that order.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TableBackgroundQuery : IQueryNode
	{
		
		public FillFormatQuery Fill { get; set; }

		
		/// <summary>
		/// Yielded as "picture", although its type is the same picture-format query that
		/// ShapesQuery yields as "pictureFormat".
		/// </summary>
		public PictureFormatQuery Picture { get; set; }

		
		public ReflectionFormatQuery Reflection { get; set; }

		
		public ShadowFormatQuery Shadow { get; set; }

		[JsonProperty("$where")]
		public TableBackgroundWhere Where { get; set; }

		/// <summary>
		/// Any unmatched JSON keys are stored here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Returns an empty sequence when none of the five nodes is set.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Fill != null) yield return ("fill", Fill);
			if (Picture != null) yield return ("picture", Picture);
			if (Reflection != null) yield return ("reflection", Reflection);
			if (Shadow != null) yield return ("shadow", Shadow);
			if (Where != null) yield return ("$where", Where);
		}
	}
}

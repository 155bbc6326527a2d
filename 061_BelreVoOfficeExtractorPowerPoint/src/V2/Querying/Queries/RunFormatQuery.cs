/*
 * Deserialized query node for run formatting: a LanguageID flag, a nested FontQuery that reaches
 * into fill, glow, shadow and color queries, and an optional "$where" node.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class RunFormatQuery : IQueryNode
	{
		public bool? LanguageID { get; set; }
		public FontQuery Font { get; set; }
		[JsonProperty("$where")]
		public RunFormatWhere Where { get; set; }

		/// <summary>
		/// Unmatched JSON keys are kept here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields "font" then "$where", skipping nulls.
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

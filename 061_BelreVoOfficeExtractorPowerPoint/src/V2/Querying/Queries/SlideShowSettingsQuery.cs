/*
 * Deserialized query node for slide show settings: eight nullable flags and an optional "$where"
 * node. Since there are no nested query types, GetChildren yields at most the "$where" pair.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class SlideShowSettingsQuery : IQueryNode
	{
		public bool? ShowType { get; set; }
		public bool? ShowWithAnimation { get; set; }
		public bool? ShowWithNarration { get; set; }
		public bool? LoopUntilStopped { get; set; }
		public bool? StartingSlide { get; set; }
		public bool? EndingSlide { get; set; }
		public bool? AdvanceMode { get; set; }
		public bool? RangeType { get; set; }
		/// <summary>
		/// Mapped explicitly because "$where" is not a valid C# identifier; the same literal is
		/// used in GetChildren.
		/// </summary>
		[JsonProperty("$where")]
		public SlideShowSettingsWhere Where { get; set; }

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

/*
 * Deserialized query node for connector formatting. Besides nullable flags it nests two
 * ShapesQuery nodes, one for each connected end, so nesting continues from a connector into shape
 * queries; GetChildren exposes those and "$where" to whatever walks the tree.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class ConnectorFormatQuery : IQueryNode
	{
		public bool? Type { get; set; }
		public bool? BeginConnected { get; set; }
		public bool? BeginConnectionSite { get; set; }
		public bool? EndConnected { get; set; }
		public bool? EndConnectionSite { get; set; }
		public ShapesQuery BeginConnectedShape { get; set; }
		public ShapesQuery EndConnectedShape { get; set; }
		[JsonProperty("$where")]
		public ConnectorFormatWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Order is begin shape, end shape, then "$where"; any null member is skipped.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (BeginConnectedShape != null)
			{
				yield return ("beginConnectedShape", BeginConnectedShape);
			}
			if (EndConnectedShape != null)
			{
				yield return ("endConnectedShape", EndConnectedShape);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

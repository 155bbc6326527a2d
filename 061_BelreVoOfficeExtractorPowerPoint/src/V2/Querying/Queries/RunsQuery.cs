/*
 * Deserialized query node for text runs: flags for text, position and bounds, a nested
 * RunFormatQuery, and two nodes typed ParagraphsQuery and TextFrameQuery, plus an optional
 * "$where" node. Because those members hold further query nodes, nesting continues through them,
 * and GetChildren exposes each one that is set.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
    public class RunsQuery : IQueryNode
	{
		public bool? Text { get; set; }
		public bool? Start { get; set; }
		public bool? Length { get; set; }
		public bool? BoundLeft { get; set; }
		public bool? BoundTop { get; set; }
		public bool? BoundHeight { get; set; }
		public bool? BoundWidth { get; set; }
		public RunFormatQuery RunFormat { get; set; }
		public ParagraphsQuery ParentParagraph { get; set; }
		public TextFrameQuery ParentTextFrame { get; set; }
		/// <summary>
		/// Index is a plain flag like the others even though it is declared after the nested
		/// members, so GetChildren never yields it.
		/// </summary>
		public bool? Index { get; set; }
		[JsonProperty("$where")]
		public RunWhere Where { get; set; }

		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (RunFormat != null)
			{
				yield return ("runFormat", RunFormat);
			}
			if (ParentParagraph != null)
			{
				yield return ("parentParagraph", ParentParagraph);
			}
			if (ParentTextFrame != null)
			{
				yield return ("parentTextFrame", ParentTextFrame);
			}
			if(Where != null)
			{
				yield return ("$where", Where);
			}
		}

		}
	}

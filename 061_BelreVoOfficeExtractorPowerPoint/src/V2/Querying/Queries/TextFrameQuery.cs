/*
 * Query node for a shape's text frame. Flags cover the text, its presence, its length and
 * LanguageID, while nested queries reach frame formatting, default paragraph and run formatting,
 * paragraphs and the owning shape. GetChildren yields each nested node that is set, in declaration
 * order, with "$where" last. ParentShape is a ShapesQuery whose TextFrame is this type, so queries
 * can alternate between the two as deep as the JSON nests.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries
{
	public class TextFrameQuery : IQueryNode
	{
		
		/// <summary>
		/// The four flags through LanguageID stay null unless present. GetChildren skips them.
		/// </summary>
		public bool? Text { get; set; }

		
		public bool? HasText { get; set; }

		
		public bool? Length { get; set; }

		
		public bool? LanguageID { get; set; }

		
		public TextFrameFormatQuery TextFrameFormat { get; set; }

		
		/// <summary>
		/// The default paragraph and run formats are separate nodes from Paragraphs, and each is
		/// yielded under its own key.
		/// </summary>
		public ParagraphFormatQuery DefaultParagraphFormat { get; set; }

		
		public RunFormatQuery DefaultRunFormat { get; set; }

		
		public ParagraphsQuery Paragraphs { get; set; }

		
		public ShapesQuery ParentShape { get; set; }

		[JsonProperty("$where")]
		public TextFrameWhere Where { get; set; }

		/// <summary>
		/// Stores JSON keys with no matching property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (TextFrameFormat != null) yield return ("textFrameFormat", TextFrameFormat);
			if (DefaultParagraphFormat != null) yield return ("defaultParagraphFormat", DefaultParagraphFormat);
			if (DefaultRunFormat != null) yield return ("defaultRunFormat", DefaultRunFormat);
			if (Paragraphs != null) yield return ("paragraphs", Paragraphs);
			if (ParentShape != null) yield return ("parentShape", ParentShape);
			if (Where != null) yield return ("$where", Where);
		}
	}
}

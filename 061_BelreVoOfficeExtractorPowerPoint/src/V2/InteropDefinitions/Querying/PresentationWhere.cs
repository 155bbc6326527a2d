/*
 * Top-level JSON query over a presentation, with one optional nested node for each area. These
 * cover source and runtime state, notes master, page setup, slide-show settings, tags, extra
 * colors, slides, designs, sections, built-in and custom document properties, and fonts. The $or,
 * $and and $not combinators sit alongside them. GetChildren exposes the nodes that are set, each
 * under a label.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class PresentationWhere : IQueryNode
	{
		public PresentationSourceWhere Source { get; set; }
		public PresentationRuntimeWhere Runtime { get; set; }
		public MasterWhere NotesMaster { get; set; }
		public PageSetupWhere PageSetup { get; set; }
		public SlideShowSettingsWhere SlideShowSettings { get; set; }
		public TagWhere Tags { get; set; }
		public ExtraColorWhere ExtraColors { get; set; }
		public SlideWhere Slides { get; set; }
		public DesignWhere Designs { get; set; }
		public SectionWhere Sections { get; set; }
		/// <summary>
		/// Built-in and custom document properties share the DocumentPropertyWhere type and are
		/// told apart only by which property holds them.
		/// </summary>
		public DocumentPropertyWhere BuiltInDocumentProperties { get; set; }
		public PresentationFontWhere Fonts { get; set; }
		public DocumentPropertyWhere CustomDocumentProperties { get; set; }
		[JsonProperty("$or")]
		public PresentationWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public PresentationWhere[] And { get; set; }
		[JsonProperty("$not")]
		public PresentationWhere Not { get; set; }
		/// <summary>
		/// Receives any JSON key that maps to no property here.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }
		/// <summary>
		/// Yields the children that are set in declaration order, each under a camelCase label.
		/// Combinator entries use their original array index, so with $and [null, x] the label for
		/// x is $and[1].
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Source != null) yield return ("source", Source);
			if (Runtime != null) yield return ("runtime", Runtime);
			if (NotesMaster != null) yield return ("notesMaster", NotesMaster);
			if (PageSetup != null) yield return ("pageSetup", PageSetup);
			if (SlideShowSettings != null) yield return ("slideShowSettings", SlideShowSettings);
			if (Tags != null) yield return ("tags", Tags);
			if (ExtraColors != null) yield return ("extraColors", ExtraColors);
			if (Slides != null) yield return ("slides", Slides);
			if (Designs != null) yield return ("designs", Designs);
			if (Sections != null) yield return ("sections", Sections);
			if (BuiltInDocumentProperties != null) yield return ("builtInDocumentProperties", BuiltInDocumentProperties);
			if (Fonts != null) yield return ("fonts", Fonts);
			if (CustomDocumentProperties != null) yield return ("customDocumentProperties", CustomDocumentProperties);
			if (Or != null) for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) yield return ($"$or[{i}]", Or[i]); }
			if (And != null) for (var i = 0; i < And.Length; i++) { if (And[i] != null) yield return ($"$and[{i}]", And[i]); }
			if (Not != null) yield return ("$not", Not);
		}
	}
}

/*
 * Applies alignment, spacing and indents to a shape's text. Alignment and spacing go through the
 * TextFrame paragraph format, while the indents go through TextFrame2, whose ParagraphFormat2
 * exposes them.
 */
using System;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint.Formatting
{
	using Office = Microsoft.Office.Core;

	public class ParagraphFormat : IFormatter
	{
		public string Alignment { get; set; } // "ppAlignCenter", "ppAlignJustify", "ppAlignLeft", "ppAlignRIght"
		public float FirstLineIndent { get; set; } // 0 to 1500000
		public float SpaceAfter { get; set; }
		public float SpaceBefore { get; set; }
		public float LeftIndent { get; set; }
		public int IndentLevel { get; set; } // 1-8 : must be >= 1

		public virtual void Apply(Shape shape)
		{
			// If shape does not not have a TextFrame, simply return
			if (shape.HasTextFrame != Office.MsoTriState.msoTrue) return;

			var paragraphFormat = shape.TextFrame.TextRange.ParagraphFormat;

			PpParagraphAlignment alignment;
			// A null or unparsable Alignment leaves the current alignment unchanged instead of
			// throwing.
			if (Enum.TryParse(Alignment, out alignment))
				paragraphFormat.Alignment = alignment;

			// Spacing is written on every call, so an unset value writes 0.
			paragraphFormat.SpaceAfter = SpaceAfter;
			paragraphFormat.SpaceBefore = SpaceBefore;

			Office.ParagraphFormat2 paragraphFormat2 = shape.TextFrame2.TextRange.ParagraphFormat;
			paragraphFormat2.FirstLineIndent = FirstLineIndent;
			paragraphFormat2.LeftIndent = LeftIndent;
			// Clamps the level to at least 1, so the default 0 becomes level 1; values above 8 are
			// passed through unchanged.
			paragraphFormat2.IndentLevel = Math.Max(IndentLevel, 1);
		}
	} //ParagraphFormat
} //namespace

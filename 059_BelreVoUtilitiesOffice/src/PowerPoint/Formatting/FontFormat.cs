/*
 * Applies a single font setting to all text of a shape that has a text frame, writing every
 * property on each call. Nothing is optional, so a default instance writes a null name, size 0,
 * color 0 and switches bold, italic and underline off.
 */
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint.Formatting
{
	using Office = Microsoft.Office.Core;

	public class FontFormat : IFormatter
	{
		public string Name { get; set; }
		public int Size { get; set; }
		public bool Bold { get; set; }
		public bool Italic { get; set; }
		public bool Underline { get; set; }
		public int ColorRgb { get; set; }

		public virtual void Apply(Shape shape)
		{
			// If shape does not not have a TextFrame, simply return
			if (shape.HasTextFrame != Office.MsoTriState.msoTrue) return;

			var textRange = shape.TextFrame.TextRange;
			textRange.Font.Name = Name;
			textRange.Font.Size = Size;
			// Each bool maps only to msoTrue or msoFalse, so a mixed tri-state value is never
			// written.
			textRange.Font.Bold = Bold ? Office.MsoTriState.msoTrue : Office.MsoTriState.msoFalse;
			textRange.Font.Italic = Italic ? Office.MsoTriState.msoTrue : Office.MsoTriState.msoFalse;
			textRange.Font.Underline = Underline ? Office.MsoTriState.msoTrue : Office.MsoTriState.msoFalse;
			textRange.Font.Color.RGB = ColorRgb;
		}
	}
}

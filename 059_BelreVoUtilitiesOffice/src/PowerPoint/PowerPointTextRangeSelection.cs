/*
 * Wraps a text selection inside one shape, capturing the first selected slide, the first shape and
 * the text range when constructed. The identifier combines the slide id, shape id, selected text,
 * start, length, shape position and the factory's shape id. Moving the shape or changing the
 * selected span therefore produces a different identifier.
 */
using System;
using System.Text;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint
{
	internal class PowerPointTextRangeSelection : PowerPointSelectionInfoBase
	{
		private readonly TextRange _textRange;
		private readonly Slide _slide;
		private readonly Shape _shape;
		private readonly string _textRangeID;
		private readonly Selection _selection;

		public PowerPointTextRangeSelection(PowerPointApplication pptApplication, Selection selection)
			: base(pptApplication)
		{
			_selection = selection;
			_slide = selection.SlideRange[1];
			_shape = selection.ShapeRange[1];
			_textRange = selection.TextRange;
			_textRangeID = GenerateIDString();
		}

		private string GenerateIDString()
		{
			StringBuilder sb = new StringBuilder(_slide.SlideID.ToString());
			// Start and Length are character positions within the shape's text, so selecting
			// another span of the same text changes the identifier.
			sb.AppendFormat("([{0}-{1} ; {2}, {3}])", PowerPointApplication.TryGetShapeId(_shape), _textRange.Text, _textRange.Start, _textRange.Length);
			sb.AppendFormat("Top - {0}, Left - {1}", _shape.Top, _shape.Left);
			sb.Append(PowerPointSelectionInfoFactory.GetIDFromShape(this.PowerPointApplication, _shape));

			return sb.ToString();
		}

		public override Selection PowerPointSelection => _selection;

		public override OfficeSelectionType Type => OfficeSelectionType.PowerPointTextRange;

		public override object SelectedObject => _textRange;

		public override string Identifier => _textRangeID;

		/// <summary>
		/// Matches only another text-range selection whose identifier string is exactly equal.
		/// </summary>
		public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
		{
			if (compareObject.Type != OfficeSelectionType.PowerPointTextRange)
			{
				return false;
			}
			if (compareObject.Identifier != Identifier)
			{
				return false;
			}
			return true;
		}
	}
}

/*
 * Wraps a PowerPoint selection of shapes, capturing the first selected slide and the shape range
 * at construction and building a text identifier from them. Two such selections count as the same
 * when both are shape-range selections with equal identifiers.
 */
using System;
using System.Text;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint
{
	internal class PowerPointShapeRangeSelection : PowerPointSelectionInfoBase
	{
		private readonly ShapeRange _shapeRange;
		private readonly string _shapeRangeID;
		private readonly Slide _slide;
		private readonly Selection _selection;

		public PowerPointShapeRangeSelection(PowerPointApplication pptApplication, Selection selection) : base(pptApplication)
		{
			_selection = selection;
			// SlideRange is 1-based in the PowerPoint object model, so [1] is the first slide.
			_slide = selection.SlideRange[1];
			_shapeRange = selection.ShapeRange;
			// Must run last because it reads the _slide and _shapeRange values set above.
			_shapeRangeID = GenerateIDString();
		}

		private string GenerateIDString()
		{
			// The identifier is the slide id followed by braces around each shape's factory id in
			// range order, e.g. slide 256 with shapes giving "A" and "B" yields "256{AB}".
			StringBuilder sb = new StringBuilder(_slide.SlideID.ToString());
			sb.Append("{");
			foreach (Shape s in _shapeRange)
			{
				sb.Append(PowerPointSelectionInfoFactory.GetIDFromShape(this.PowerPointApplication, s));
			}
			sb.Append("}");
			return sb.ToString();
		}

		public override Selection PowerPointSelection => _selection;

		public override OfficeSelectionType Type => OfficeSelectionType.PowerPointShapeRange;

		public override object SelectedObject => _shapeRange;

		public override string Identifier => this._shapeRangeID;

		public override bool IsSameAs(OfficeSelectionInfoBase compareObject)
		{
			if (compareObject.Type != OfficeSelectionType.PowerPointShapeRange)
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

/*
 * Applies text frame settings to a shape that has a text frame and returns early for any other
 * shape. AutoSize and the four margins are written on every call. WrapText is applied only when it
 * is set, and orientation and the two anchors only when their strings parse to enum names.
 */
using System;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;


namespace BelreVo.Utilities.Office.PowerPoint.Formatting
{
	using Office = Microsoft.Office.Core;

	public class TextFrameFormat : IFormatter
	{
		public bool AutoSize { get; set; }
		public bool? WrapText { get; set; }
		public string HorizontalAnchor { get; set; }
		public float MarginBottom { get; set; }
		public float MarginLeft { get; set; }
		public float MarginRight { get; set; }
		public float MarginTop { get; set; }
		public string Orientation { get; set; } // "msoTextOrientationDownward", "msoTextOrientationHorizontal", "msoTextOrientationMixed", "msoTextOrientationUpward", "msoTextOrientationVerticalFarEast", "msoTextOrientationVertical270", "msoTextOrientationVerticalMixed"
		public string VerticalAnchor { get; set; } // "msoAnchorTop", "msoAnchorMiddle", "msoAnchorBottom", "msoAnchorMixed"


		public virtual void Apply(Shape shape)
		{
			// If shape does not not have a TextFrame, simply return
			if (shape.HasTextFrame != Office.MsoTriState.msoTrue) return;

			var textFrame = shape.TextFrame;
			// True grows the shape to fit its text and false turns auto-sizing off; with a plain
			// bool, the current mode cannot be left as it is.
			textFrame.AutoSize = AutoSize ? PpAutoSize.ppAutoSizeShapeToFitText : PpAutoSize.ppAutoSizeNone;
			if (WrapText != null)
				textFrame.WordWrap = WrapText.Value ? Office.MsoTriState.msoTrue : Office.MsoTriState.msoFalse;

			// The margins are non-nullable, so an unset instance sets all four to 0.
			textFrame.MarginBottom = MarginBottom;
			textFrame.MarginLeft = MarginLeft;
			textFrame.MarginRight = MarginRight;
			textFrame.MarginTop = MarginTop;

			Office.MsoTextOrientation orientation;
			// Enum.TryParse matches the string to an enum name; a null, empty or misspelled value
			// is skipped silently rather than throwing, unlike BulletFormat's Type.
			if (Enum.TryParse(Orientation, out orientation))
				textFrame.Orientation = orientation;

			Office.MsoHorizontalAnchor horizontalAnchor;
			if (Enum.TryParse(HorizontalAnchor, out horizontalAnchor))
				textFrame.HorizontalAnchor = horizontalAnchor;

			Office.MsoVerticalAnchor verticalAnchor;
			if (Enum.TryParse(VerticalAnchor, out verticalAnchor))
				textFrame.VerticalAnchor = verticalAnchor;
		}
	} //TextFrameFormat
} //namespace
